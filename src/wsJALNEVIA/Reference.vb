' Calls a remote SOAP service exposing two operations, GetADFPDF and DealerWebService, each taking
' the same seven string arguments and returning one string. PDFAPI attaches its
' AppraisalWebServiceHeader field, an AppraisalWebServiceParameters holding user name, password
' and access level, as a SOAP header on both operations. Synchronous calls go through Invoke.
' Asynchronous calls go through InvokeAsync, whose completion callback raises an event carrying
' GetADFPDFCompletedEventArgs for either operation. The enumerations mirror schema types, while
' the operations take plain strings, so enum values are turned into text by the caller. The Url
' and UseDefaultCredentials members together turn off default credentials when a local endpoint is
' replaced by a remote one.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace wsJALNEVIA
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.appraisal-services.example/services")>  _
    Partial Public Class AppraisalWebServiceParameters
        Inherits System.Web.Services.Protocols.SoapHeader
        
        ''' <summary>
        ''' Backing field for UserName. The header is serialized through the public properties, so
        ''' these fields are only reached through them.
        ''' </summary>
        Private UserNameField As String
        
        ''' <summary>
        ''' Backing field for Password. It is sent in every call's SOAP header with the other two
        ''' values.
        ''' </summary>
        Private PasswordField As String
        
        ''' <summary>
        ''' Backing field for accessLevel. It is a free-form string, and nothing on the client
        ''' limits its values.
        ''' </summary>
        Private accessLevelField As String
        
        '''<remarks/>
        Public Property UserName() As String
            Get
                ' Plain read of the stored value with no defaulting. An unset name reads as
                ' Nothing.
                Return Me.UserNameField
            End Get
            Set
                ' Stored as given, with no trimming or checking before it is serialized.
                Me.UserNameField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Password() As String
            Get
                ' Returns the stored password unchanged.
                Return Me.PasswordField
            End Get
            Set
                ' Stored as given and serialized as-is into the header.
                Me.PasswordField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property accessLevel() As String
            Get
                ' Returns the stored access level unchanged.
                Return Me.accessLevelField
            End Get
            Set
                ' Stored as given. Any string is accepted.
                Me.accessLevelField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.appraisal-services.example/services")>  _
    Public Enum URLTypeEnum
        
        '''<remarks/>
        NetFinancingURL
        
        '''<remarks/>
        LeaseURL
        
        '''<remarks/>
        NetLeaseURL
        
        '''<remarks/>
        SearchInventoryURL
        
        '''<remarks/>
        OEMInfoURL
        
        '''<remarks/>
        CreditAppICOMURL
        
        '''<remarks/>
        CarWizURL
        
        '''<remarks/>
        CarproURL
        
        '''<remarks/>
        OEMLeadCaptureURL
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.appraisal-services.example/services")>  _
    Public Enum JALNEVIAModelTypeEnum
        
        '''<remarks/>
        urlNetLease
        
        '''<remarks/>
        urlLease
        
        '''<remarks/>
        urlNetFin
        
        '''<remarks/>
        urlTrade
        
        '''<remarks/>
        urlNew
        
        '''<remarks/>
        urlCarPro
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.appraisal-services.example/services")>  _
    Public Enum VehTypeEnum
        
        '''<remarks/>
        Car
        
        '''<remarks/>
        Truck
        
        '''<remarks/>
        Both
        
        '''<remarks/>
        Other
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.appraisal-services.example/services")>  _
    Public Enum JALNEVIAAreaEnum
        
        '''<remarks/>
        All
        
        '''<remarks/>
        Engine
        
        '''<remarks/>
        Body
        
        '''<remarks/>
        Acc
        
        '''<remarks/>
        Glass
        
        '''<remarks/>
        Tires
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.appraisal-services.example/services")>  _
    Public Enum AdFeedTypeEnum
        
        '''<remarks/>
        forSaleByOwner
        
        '''<remarks/>
        dealerTradeIn
        
        '''<remarks/>
        mfgSpecified
        
        '''<remarks/>
        mfgNonOEM
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.appraisal-services.example/services")>  _
    Public Enum AIPServiceTypeEnum
        
        '''<remarks/>
        AutoWeb
        
        '''<remarks/>
        Merlin
        
        '''<remarks/>
        OutOfBand
        
        '''<remarks/>
        BAP
        
        '''<remarks/>
        BAPUSEDCARS
        
        '''<remarks/>
        BAPCAR
        
        '''<remarks/>
        BAPTRUCK
        
        '''<remarks/>
        ICOM
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.appraisal-services.example/services")>  _
    Public Enum CRMServiceTypeEnum
        
        '''<remarks/>
        Quik
        
        '''<remarks/>
        ProCarma
        
        '''<remarks/>
        eMentum
        
        '''<remarks/>
        DealerTrack
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.appraisal-services.example/services")>  _
    Public Enum ProductID
        
        '''<remarks/>
        ClubDATNL
        
        '''<remarks/>
        ClubDATNLSCAN
        
        '''<remarks/>
        GetCarpro
        
        '''<remarks/>
        GetAutoWeb
        
        '''<remarks/>
        GetMerlin
        
        '''<remarks/>
        GetMerlinEmbedded
        
        '''<remarks/>
        GetEtrade
        
        '''<remarks/>
        GetBAP
        
        '''<remarks/>
        GetAppraisalFlyer2
        
        '''<remarks/>
        GetAppraisalFlyer2_BAPOEM
        
        '''<remarks/>
        GetNetcarsAppraisalFlyer
        
        '''<remarks/>
        GetBAPNetcarsAppraisalFlyer
        
        '''<remarks/>
        GetMATrucksAppraisalFlyer
        
        '''<remarks/>
        GetBTEtradeTrucksAppraisalFlyer
        
        '''<remarks/>
        GetSBNAppraisalFlyer
        
        '''<remarks/>
        GetETradeAppraisalPDF
        
        '''<remarks/>
        GetBAPAppraisalPDF
        
        '''<remarks/>
        GetETradeAppraisalFlyer
        
        '''<remarks/>
        GetSBNAppraisalPDF
        
        '''<remarks/>
        GetBAPTrucksE2AppraisalFlyer
        
        '''<remarks/>
        GetBAPTruckAppraisalFlyer
        
        '''<remarks/>
        GetNETTruckAppraisalFlyer
        
        '''<remarks/>
        GetBTEtradeTruckAppraisalFlyer
        
        '''<remarks/>
        GetBAPTrucksE2AppraisalPDF
        
        '''<remarks/>
        GetBAPTrucksAppraisalPDF
        
        '''<remarks/>
        GetETradeAppraisalPDF_E2
        
        '''<remarks/>
        GetBAPRVTEAppraisalFlyer
        
        '''<remarks/>
        GetBAPTruckFlyer
        
        '''<remarks/>
        GetBTEtradeTrucksAppraisalPDF
        
        '''<remarks/>
        GetNetcarsTruckAppraisalPDF
        
        '''<remarks/>
        GetBTEtradeTruckAppraisalPDF
        
        '''<remarks/>
        GetAppraisalPDF
        
        '''<remarks/>
        GetAppraisalFlyer
        
        '''<remarks/>
        GetAppraisalFlyer2_BAP
        
        '''<remarks/>
        GetBTUsedCarsAppraisalFlyer
        
        '''<remarks/>
        GetBTNewCarsAppraisalFlyer
        
        '''<remarks/>
        GetBTTrucksAppraisalFlyer
        
        '''<remarks/>
        OEMEtradeDilerTrackAppraisalFlyer
        
        '''<remarks/>
        GetBTUsedCarAppraisalPDF
        
        '''<remarks/>
        GetBTNewAppraisalPDF
        
        '''<remarks/>
        GetBTTruckAppraisalPDF
        
        '''<remarks/>
        GetAppraisalFlyer2_BTOEM
        
        '''<remarks/>
        OEMEtradeDilerTrackAppraisalFlyer_BT
        
        '''<remarks/>
        GetAppraisalFlyer3
        
        '''<remarks/>
        GetAppraisalFlyer3_BT
        
        '''<remarks/>
        GetBAPNewUsedCarsAppraisalFlyer
        
        '''<remarks/>
        GetBAPRVTMTAppraisalFlyer
        
        '''<remarks/>
        GetBAPRVTRVAppraisalFlyer
        
        '''<remarks/>
        GetETradeAppraisalPDFEMF
        
        '''<remarks/>
        GetETradeAppraisalFlyer_E2
        
        '''<remarks/>
        GetBTETradeTrucksAppraisalFlyer_E2
        
        '''<remarks/>
        GetETradeAppraisalFlyer_SNH
        
        '''<remarks/>
        GetETradeAppraisalPDF_SNH
        
        '''<remarks/>
        GetBAPNewAppraisalFlyer
        
        '''<remarks/>
        GetBAPUsedAppraisalFlyer
        
        '''<remarks/>
        GetBAPTTruckAppraisalFlyer
        
        '''<remarks/>
        GetNETTruckAppraisalFlyer_E2
        
        '''<remarks/>
        NewBAPPDFNoAuctionValue
        
        '''<remarks/>
        NewBAPPDFNoAuctionValueTruck
        
        '''<remarks/>
        GetBTEtradeTrucksAppraisalPDF_E2
        
        '''<remarks/>
        GetNetcarsTruckAppraisalPDFV2
        
        '''<remarks/>
        GetBTEtradeTruckAppraisalPDFV2
        
        '''<remarks/>
        GetBAPNewTruckAppraisalFlyer
        
        '''<remarks/>
        GetBAPUsedTruckAppraisalFlyer
        
        '''<remarks/>
        GetBAPNewUsedCarsAppraisalFlyerE2
        
        '''<remarks/>
        GetBAPNewUsedTruckAppraisalFlyerE2
        
        '''<remarks/>
        GetAutoWebAppraisalFlyer2
        
        '''<remarks/>
        GetAutoWebNewAppraisalFlyer2E2
        
        '''<remarks/>
        GetAutoWebNewTruckAppraisalFlyer2E2
        
        '''<remarks/>
        GetAutoWebOkVehiPreApprovedAppraisalFlyer2E2
        
        '''<remarks/>
        GetAutoWebOkVehiPreApprovedTruckAppraisalFlyer2E2
        
        '''<remarks/>
        GetAutoWebAppraisalPDF
        
        '''<remarks/>
        GetAutoWebNewAppraisalPDFE2
        
        '''<remarks/>
        GetAutoWebUsedAppraisalPDFE2
        
        '''<remarks/>
        GetAutoWebNewTruckAppraisalPDFE2
        
        '''<remarks/>
        GetAutoWebUsedTruckAppraisalPDFE2
        
        '''<remarks/>
        GetAutoWebOkVehiPreApprovedAppraisalPDFE2
        
        '''<remarks/>
        GetAutoWebOkVehiPreApprovedTruckAppraisalPDFE2
        
        '''<remarks/>
        GetMerlinModelForm2_full
        
        '''<remarks/>
        GetMerlinModelForm2_full_E2
        
        '''<remarks/>
        GetMerlinModelForm2_full_E2_new
        
        '''<remarks/>
        GetMerlinModelForm2_full_E2_used
        
        '''<remarks/>
        GetMerlinModelForm2_full_E2_used_new
        
        '''<remarks/>
        GetMerlinTruckForm2_full
        
        '''<remarks/>
        GetMerlinTruckForm2_full_E2
        
        '''<remarks/>
        GetMerlinTruckForm2_full_E2_new
        
        '''<remarks/>
        GetMerlinTruckForm2_full_E2_used
        
        '''<remarks/>
        GetMerlinTruckForm2_full_E2_used_new
        
        '''<remarks/>
        GetNETMerlinTruck_used
        
        '''<remarks/>
        GetNETMerlinTruck_new
        
        '''<remarks/>
        GetNETMerlinOKVehicle_used
        
        '''<remarks/>
        GetNETMerlinOKVehicle_new
        
        '''<remarks/>
        GetADFPDF
        
        '''<remarks/>
        GetJALNEVIAFlyer
        
        '''<remarks/>
        GetBTUsedCarsAppraisalPDF
        
        '''<remarks/>
        GetBTNewCarsAppraisalPDF
        
        '''<remarks/>
        GetBTTrucksAppraisalPDF
        
        '''<remarks/>
        NetcarsFlyer
        
        '''<remarks/>
        BAPNetcarsFlyer
        
        '''<remarks/>
        NetcarsPDF
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.appraisal-services.example/services")>  _
    Public Enum DestinationFormatEnum
        
        '''<remarks/>
        PDF
        
        '''<remarks/>
        HTMLEmail
        
        '''<remarks/>
        ASPHTMLpage
        
        '''<remarks/>
        DMS
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.appraisal-services.example/services")>  _
    Public Enum DestinationCodes
        
        '''<remarks/>
        nbsTANDEM
        
        '''<remarks/>
        MahindraTANDEM
        
        '''<remarks/>
        ClubDATANDEM
        
        '''<remarks/>
        nbsTANDEMOCL
        
        '''<remarks/>
        nbsTANDEMOkVehi
        
        '''<remarks/>
        VolvoTANDEM
        
        '''<remarks/>
        NationwideTANDEM
        
        '''<remarks/>
        UsAutoSourceTANDEM
    End Enum
    
    ''' <summary>
    ''' Client proxy for the service. It inherits URL handling, timeouts and SOAP serialization from
    ''' SoapHttpClientProtocol, and adds the two operations, their async forms and the credential
    ''' handling below.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")>  _
    Public Class PDFAPI
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        '''<remarks/>
        Public AppraisalWebServiceHeader As AppraisalWebServiceParameters
        
        ''' <summary>
        ''' Callback delegate for GetADFPDF completions. It is created on the first async call and
        ''' reused for later ones.
        ''' </summary>
        Private GetADFPDFOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Callback delegate for DealerWebService completions, created and reused the same way.
        ''' </summary>
        Private DealerWebServiceOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' True once the caller has chosen UseDefaultCredentials. It stays False only when the
        ''' constructor itself switched credentials on for a local URL, and only then may the Url
        ''' setter switch them off again.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        '''<remarks/>
        Public Sub New()
            ' After the base constructor runs, the URL is whatever the base class holds. This
            ' proxy does not assign one here.
            MyBase.New
            ' Turns default credentials on for a local endpoint, for example localhost on port
            ' 8080, without marking that as the caller's choice.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                ' Must come after the line above, because the shadowed UseDefaultCredentials
                ' setter sets the flag to True. Resetting it here records that the choice was
                ' automatic.
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' A non-local starting URL counts as explicit, so later URL changes never touch
                ' credentials.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Hides the base Url so that a URL change can also turn off credentials the constructor
        ''' turned on automatically.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' All three must hold: the old URL is local, credentials were set automatically,
                ' and the new URL is not local. Moving from localhost:8080 to a remote host turns
                ' them off. A move between two local URLs keeps them on.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Set through MyBase so the flag stays False. Going through Me would mark it
                    ' as the caller's choice.
                    MyBase.UseDefaultCredentials = false
                End If
                ' The new URL is stored after the credential check, because that check reads the
                ' old value from MyBase.Url.
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Hides the base property so that any assignment by the caller is remembered as explicit.
        ''' </summary>
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                ' Passes the value straight to the base, which the HTTP requests actually use.
                MyBase.UseDefaultCredentials = value
                ' From here on, the Url setter leaves credentials alone.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        '''<remarks/>
        Public Event GetADFPDFCompleted As GetADFPDFCompletedEventHandler
        
        '''<remarks/>
        Public Event DealerWebServiceCompleted As GetADFPDFCompletedEventHandler
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapHeaderAttribute("AppraisalWebServiceHeader"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.appraisal-services.example/services/GetADFPDF", RequestNamespace:="http://www.appraisal-services.example/services", ResponseNamespace:="http://www.appraisal-services.example/services", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetADFPDF(ByVal destinationCode As String, ByVal transactionid As String, ByVal DestinationFormat As String, ByVal PlayTraffic As String, ByVal URLType As String, ByVal OEM As String, ByVal RebuildPDF As String) As String
            ' Sends the arguments in the declared order under the operation name "GetADFPDF", with
            ' the header attached as its attribute declares. The service's return value arrives as
            ' the first result element. SOAP faults and HTTP errors surface as exceptions from
            ' Invoke.
            Dim results() As Object = Me.Invoke("GetADFPDF", New Object() {destinationCode, transactionid, DestinationFormat, PlayTraffic, URLType, OEM, RebuildPDF})
            ' Only one value is returned, so the first element is the whole answer.
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetADFPDFAsync(ByVal destinationCode As String, ByVal transactionid As String, ByVal DestinationFormat As String, ByVal PlayTraffic As String, ByVal URLType As String, ByVal OEM As String, ByVal RebuildPDF As String)
            ' Passes Nothing as userState. Only one such call per proxy can then be told apart or
            ' cancelled.
            Me.GetADFPDFAsync(destinationCode, transactionid, DestinationFormat, PlayTraffic, URLType, OEM, RebuildPDF, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetADFPDFAsync(ByVal destinationCode As String, ByVal transactionid As String, ByVal DestinationFormat As String, ByVal PlayTraffic As String, ByVal URLType As String, ByVal OEM As String, ByVal RebuildPDF As String, ByVal userState As Object)
            ' Creates the completion delegate once and reuses it for later async calls on this
            ' proxy.
            If (Me.GetADFPDFOperationCompleted Is Nothing) Then
                Me.GetADFPDFOperationCompleted = AddressOf Me.OnGetADFPDFOperationCompleted
            End If
            ' Returns without waiting. userState is handed back in the event and is the key that
            ' CancelAsync uses.
            Me.InvokeAsync("GetADFPDF", New Object() {destinationCode, transactionid, DestinationFormat, PlayTraffic, URLType, OEM, RebuildPDF}, Me.GetADFPDFOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Runs when the async GetADFPDF call finishes, fails or is cancelled. In each case the
        ''' event is raised, carrying any error rather than throwing it.
        ''' </summary>
        Private Sub OnGetADFPDFOperationCompleted(ByVal arg As Object)
            ' The argument is always the InvokeCompletedEventArgs built by the base class for this
            ' call.
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            ' Handlers read the answer from Result, which throws if the call failed or was
            ' cancelled.
            RaiseEvent GetADFPDFCompleted(Me, New GetADFPDFCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapHeaderAttribute("AppraisalWebServiceHeader"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.appraisal-services.example/services/DealerWebService", RequestNamespace:="http://www.appraisal-services.example/services", ResponseNamespace:="http://www.appraisal-services.example/services", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function DealerWebService(ByVal destinationCode As String, ByVal transactionid As String, ByVal DestinationFormat As String, ByVal PlayTraffic As String, ByVal URLType As String, ByVal OEM As String, ByVal RebuildPDF As String) As String
            ' Same argument list and order as GetADFPDF, sent under the operation name
            ' "DealerWebService" with the same header.
            Dim results() As Object = Me.Invoke("DealerWebService", New Object() {destinationCode, transactionid, DestinationFormat, PlayTraffic, URLType, OEM, RebuildPDF})
            ' The first result element is the service's string answer.
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub DealerWebServiceAsync(ByVal destinationCode As String, ByVal transactionid As String, ByVal DestinationFormat As String, ByVal PlayTraffic As String, ByVal URLType As String, ByVal OEM As String, ByVal RebuildPDF As String)
            ' Passes Nothing as userState, as the shorter GetADFPDFAsync overload does.
            Me.DealerWebServiceAsync(destinationCode, transactionid, DestinationFormat, PlayTraffic, URLType, OEM, RebuildPDF, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub DealerWebServiceAsync(ByVal destinationCode As String, ByVal transactionid As String, ByVal DestinationFormat As String, ByVal PlayTraffic As String, ByVal URLType As String, ByVal OEM As String, ByVal RebuildPDF As String, ByVal userState As Object)
            ' Its own delegate, separate from the GetADFPDF one, so each operation raises its own
            ' event.
            If (Me.DealerWebServiceOperationCompleted Is Nothing) Then
                Me.DealerWebServiceOperationCompleted = AddressOf Me.OnDealerWebServiceOperationCompleted
            End If
            ' Returns without waiting. The outcome arrives in DealerWebServiceCompleted.
            Me.InvokeAsync("DealerWebService", New Object() {destinationCode, transactionid, DestinationFormat, PlayTraffic, URLType, OEM, RebuildPDF}, Me.DealerWebServiceOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Runs on completion of DealerWebService. It reuses the GetADFPDF argument type, since
        ''' both operations return one string.
        ''' </summary>
        Private Sub OnDealerWebServiceOperationCompleted(ByVal arg As Object)
            ' Same conversion as the GetADFPDF callback.
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            ' Raises the DealerWebService event, not the GetADFPDF one, even though the argument
            ' type is shared.
            RaiseEvent DealerWebServiceCompleted(Me, New GetADFPDFCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End Sub
        
        '''<remarks/>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' Cancels the pending async call started with this userState. Its completion event
            ' still fires, with Cancelled set.
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' True only for a URL whose host is "localhost" in any letter case and whose port is 1024
        ''' or higher. Nothing or an empty string gives False. Port 80 on localhost gives False. A
        ''' malformed URL makes the Uri constructor throw.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal serviceUrl As String) As Boolean
            If ((serviceUrl Is Nothing)  _
                        OrElse (serviceUrl Is String.Empty)) Then
                ' With no URL there is nothing to parse, so it is treated as not local.
                Return false
            End If
            ' Throws UriFormatException for relative or malformed text, which then surfaces from
            ' the constructor or the Url setter.
            Dim wsUri As System.Uri = New System.Uri(serviceUrl)
            ' Both conditions are needed. A high port on another host, or localhost on a port
            ' below 1024, counts as not local.
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            ' Every case not matched above counts as not local.
            Return false
        End Function
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")>  _
    Public Delegate Sub GetADFPDFCompletedEventHandler(ByVal sender As Object, ByVal e As GetADFPDFCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class GetADFPDFCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' The result array from the completed call. For these operations its first element holds
        ''' the string answer.
        ''' </summary>
        Private resultsField() As Object
        
        ''' <summary>
        ''' Friend so that only code in this assembly, such as the proxy's completion callbacks,
        ''' creates these arguments.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' The base class keeps the error, the cancel flag and userState, which
            ' RaiseExceptionIfNecessary reads.
            MyBase.New(exception, cancelled, userState)
            ' Kept as given and read only by Result.
            Me.resultsField = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' Throws before returning anything if the call was cancelled or failed, so a
                ' Result that is returned always comes from a successful call.
                Me.RaiseExceptionIfNecessary
                ' The string answer from the service.
                Return CType(Me.resultsField(0),String)
            End Get
        End Property
    End Class
    
End Namespace
