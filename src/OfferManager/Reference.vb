' Calls a remote SOAP operation that takes an OfferProfile and returns a string, either blocking
' through Invoke or asynchronously through InvokeAsync with a completion event. OfferManager reads
' its endpoint from application settings. It also records whether UseDefaultCredentials was chosen
' by the caller, so moving off a localhost endpoint can drop credentials that were only turned on
' automatically. OfferProfile and Offer are XML-serializable data holders, and a profile carries
' one nested Offer. The async path runs from GetOfferByDealerkeyIDAsync through InvokeAsync and
' OnGetOfferByDealerkeyIDOperationCompleted to the GetOfferByDealerkeyIDCompleted event. The
' event's Result rethrows any call failure before returning the string.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace OfferManager

    ''' <summary>
    ''' The binding name and namespace in these attributes must match the service description,
    ''' because SoapHttpClientProtocol uses them to build the SOAP envelope and action for each
    ''' call.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="OfferManager", [Namespace]:="http://Miveren.ProductServices.OnlineOffer.ServiceContracts/2010/02")>  _
    Public Class OfferManager
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

        ''' <summary>
        ''' The callback is created on the first async call and then reused by every later async
        ''' call, so one delegate instance serves all of them.
        ''' </summary>
        Private GetOfferByDealerkeyIDOperationCompleted As System.Threading.SendOrPostCallback

        ''' <summary>
        ''' This flag is false only while default credentials were switched on automatically for a
        ''' local endpoint. Any explicit assignment through UseDefaultCredentials sets it to true,
        ''' as does a constructor URL that is not local.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean

        '''<remarks/>
        Public Sub New()
            MyBase.New()
            ' This assignment goes through the shadowed Url setter. MyBase.Url has not been set
            ' yet, so the local-endpoint check on the old value fails and credentials are left
            ' unchanged.
            Me.Url = My.MySettings.Default.AppraisalMessenger_OfferManager_OfferManager
            ' For a settings URL with host localhost and port 8080, the test is true. Default
            ' credentials are then turned on, and the change is marked as automatic.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub

        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' Default credentials are cleared only when all three conditions hold: the old URL
                ' is local, the credentials were turned on automatically, and the new URL is not
                ' local. Moving from localhost on port 8080 to a remote host clears them. The flag
                ' is not reset afterwards, so moving back to localhost does not turn them on
                ' again.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true) _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false)) _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    MyBase.UseDefaultCredentials = false
                End If
                MyBase.Url = value
            End Set
        End Property

        ''' <summary>
        ''' Shadows is resolved by the static type, so code that sets UseDefaultCredentials through
        ''' a SoapHttpClientProtocol reference skips this setter and leaves the explicit flag
        ''' untouched.
        ''' </summary>
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property

        '''<remarks/>
        Public Event GetOfferByDealerkeyIDCompleted As GetOfferByDealerkeyIDCompletedEventHandler

        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://Miveren.ProductServices.OnlineOffer.ServiceContracts/2010/02/GetOffer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function GetOfferByDealerkeyID(<System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://Miveren.ProductServices.OnlineOffer.DataTypes/2010/02")> ByVal oDealerProfileToOffer As OfferProfile) As <System.Xml.Serialization.XmlElementAttribute("GetOfferResult", [Namespace]:="http://Miveren.ProductServices.OnlineOffer.ServiceContracts/2010/02")> String
            ' Invoke finds the SOAP settings from the attributes on the method with this name, so
            ' the string must match the method name. The Bare style sends the profile itself as
            ' the body element. Server faults and transport errors surface as exceptions here.
            Dim results() As Object = Me.Invoke("GetOfferByDealerkeyID", New Object() {oDealerProfileToOffer})
            ' Index 0 holds the single return value; a result with no content gives Nothing.
            Return CType(results(0),String)
        End Function

        '''<remarks/>
        Public Overloads Sub GetOfferByDealerkeyIDAsync(ByVal oDealerProfileToOffer As OfferProfile)
            ' Passing Nothing as userState means this call cannot be told apart from other calls
            ' for cancellation.
            Me.GetOfferByDealerkeyIDAsync(oDealerProfileToOffer, Nothing)
        End Sub

        '''<remarks/>
        Public Overloads Sub GetOfferByDealerkeyIDAsync(ByVal oDealerProfileToOffer As OfferProfile, ByVal userState As Object)
            If (Me.GetOfferByDealerkeyIDOperationCompleted Is Nothing) Then
                Me.GetOfferByDealerkeyIDOperationCompleted = AddressOf Me.OnGetOfferByDealerkeyIDOperationCompleted
            End If
            ' userState travels with the call. It is the key CancelAsync uses, and it comes back
            ' in the completion event args.
            Me.InvokeAsync("GetOfferByDealerkeyID", New Object() {oDealerProfileToOffer}, Me.GetOfferByDealerkeyIDOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' The protocol invokes this through the SendOrPostCallback on the context captured when
        ''' the call began, so handlers run there and not on a worker thread.
        ''' </summary>
        Private Sub OnGetOfferByDealerkeyIDOperationCompleted(ByVal arg As Object)
            ' The check reads the event's hidden backing field. With no handler attached, the
            ' outcome is dropped, including any error.
            If (Not (Me.GetOfferByDealerkeyIDCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetOfferByDealerkeyIDCompleted(Me, New GetOfferByDealerkeyIDCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        '''<remarks/>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' Cancels the pending call started with the same userState. Its completion event then
            ' reports Cancelled as true.
            MyBase.CancelAsync(userState)
        End Sub

        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3082"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://Miveren.ProductServices.OnlineOffer.DataTypes/2010/02")>  _
    Public Class OfferProfile

        ''' <summary>
        ''' OfferProfile is the request body. Its public properties serialize as elements in the
        ''' DataTypes namespace, in declaration order.
        ''' </summary>
        Private productIDField As Integer

        Private dealerIDField As String

        Private profileIDField As Integer

        Private offerIDField As Integer

        Private offerTypeField As Integer

        ''' <summary>
        ''' Date and Integer fields are value types, so they are always sent. Unset dates go out as
        ''' Date.MinValue and unset integers as 0.
        ''' </summary>
        Private offerStartField As Date

        Private offerStopField As Date

        Private priorityField As Integer

        Private wasChangedField As Date

        ''' <summary>
        ''' When oOffer is Nothing, the serializer leaves the element out of the XML.
        ''' </summary>
        Private oOfferField As Offer

        '''<remarks/>
        Public Property ProductID() As Integer
            Get
                Return Me.productIDField
            End Get
            Set
                Me.productIDField = value
            End Set
        End Property

        '''<remarks/>
        Public Property DealerID() As String
            Get
                Return Me.dealerIDField
            End Get
            Set
                Me.dealerIDField = value
            End Set
        End Property

        '''<remarks/>
        Public Property ProfileID() As Integer
            Get
                Return Me.profileIDField
            End Get
            Set
                Me.profileIDField = value
            End Set
        End Property

        '''<remarks/>
        Public Property OfferID() As Integer
            Get
                Return Me.offerIDField
            End Get
            Set
                Me.offerIDField = value
            End Set
        End Property

        '''<remarks/>
        Public Property OfferType() As Integer
            Get
                Return Me.offerTypeField
            End Get
            Set
                Me.offerTypeField = value
            End Set
        End Property

        '''<remarks/>
        Public Property OfferStart() As Date
            Get
                Return Me.offerStartField
            End Get
            Set
                Me.offerStartField = value
            End Set
        End Property

        '''<remarks/>
        Public Property OfferStop() As Date
            Get
                Return Me.offerStopField
            End Get
            Set
                Me.offerStopField = value
            End Set
        End Property

        '''<remarks/>
        Public Property Priority() As Integer
            Get
                Return Me.priorityField
            End Get
            Set
                Me.priorityField = value
            End Set
        End Property

        '''<remarks/>
        Public Property WasChanged() As Date
            Get
                Return Me.wasChangedField
            End Get
            Set
                Me.wasChangedField = value
            End Set
        End Property

        '''<remarks/>
        Public Property oOffer() As Offer
            Get
                Return Me.oOfferField
            End Get
            Set
                Me.oOfferField = value
            End Set
        End Property
    End Class

    '''<remarks/>
    <System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3082"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://Miveren.ProductServices.OnlineOffer.DataTypes/2010/02")>  _
    Public Class Offer

        ''' <summary>
        ''' Offer is the nested record inside a profile. It uses the same namespace, so its elements
        ''' are qualified the same way as the profile's.
        ''' </summary>
        Private offerIDField As Integer

        Private tradeYearField As Integer

        Private tradeMakeField As String

        Private tradeModelField As String

        Private tradeSeriesField As String

        Private tradeStyleField As String

        Private leadCarTypeField As Integer

        Private leadYearField As Integer

        Private leadMakeField As String

        Private leadModelField As String

        Private leadSeriesField As String

        Private leadStyleField As String

        ''' <summary>
        ''' An unset Active is sent as false, since a Boolean has no missing state.
        ''' </summary>
        Private activeField As Boolean

        ''' <summary>
        ''' OfferContent is carried as plain text, and any markup in it is escaped by the
        ''' serializer.
        ''' </summary>
        Private offerContentField As String

        Private wasChangedField As Date

        '''<remarks/>
        Public Property OfferID() As Integer
            Get
                Return Me.offerIDField
            End Get
            Set
                Me.offerIDField = value
            End Set
        End Property

        '''<remarks/>
        Public Property TradeYear() As Integer
            Get
                Return Me.tradeYearField
            End Get
            Set
                Me.tradeYearField = value
            End Set
        End Property

        '''<remarks/>
        Public Property TradeMake() As String
            Get
                Return Me.tradeMakeField
            End Get
            Set
                Me.tradeMakeField = value
            End Set
        End Property

        '''<remarks/>
        Public Property TradeModel() As String
            Get
                Return Me.tradeModelField
            End Get
            Set
                Me.tradeModelField = value
            End Set
        End Property

        '''<remarks/>
        Public Property TradeSeries() As String
            Get
                Return Me.tradeSeriesField
            End Get
            Set
                Me.tradeSeriesField = value
            End Set
        End Property

        '''<remarks/>
        Public Property TradeStyle() As String
            Get
                Return Me.tradeStyleField
            End Get
            Set
                Me.tradeStyleField = value
            End Set
        End Property

        '''<remarks/>
        Public Property LeadCarType() As Integer
            Get
                Return Me.leadCarTypeField
            End Get
            Set
                Me.leadCarTypeField = value
            End Set
        End Property

        '''<remarks/>
        Public Property LeadYear() As Integer
            Get
                Return Me.leadYearField
            End Get
            Set
                Me.leadYearField = value
            End Set
        End Property

        '''<remarks/>
        Public Property LeadMake() As String
            Get
                Return Me.leadMakeField
            End Get
            Set
                Me.leadMakeField = value
            End Set
        End Property

        '''<remarks/>
        Public Property LeadModel() As String
            Get
                Return Me.leadModelField
            End Get
            Set
                Me.leadModelField = value
            End Set
        End Property

        '''<remarks/>
        Public Property LeadSeries() As String
            Get
                Return Me.leadSeriesField
            End Get
            Set
                Me.leadSeriesField = value
            End Set
        End Property

        '''<remarks/>
        Public Property LeadStyle() As String
            Get
                Return Me.leadStyleField
            End Get
            Set
                Me.leadStyleField = value
            End Set
        End Property

        '''<remarks/>
        Public Property Active() As Boolean
            Get
                Return Me.activeField
            End Get
            Set
                Me.activeField = value
            End Set
        End Property

        '''<remarks/>
        Public Property OfferContent() As String
            Get
                Return Me.offerContentField
            End Get
            Set
                Me.offerContentField = value
            End Set
        End Property

        '''<remarks/>
        Public Property WasChanged() As Date
            Get
                Return Me.wasChangedField
            End Get
            Set
                Me.wasChangedField = value
            End Set
        End Property
    End Class

    '''<remarks/>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053"),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetOfferByDealerkeyIDCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' This is the results array returned by InvokeAsync, where index 0 holds the return value.
        ''' It may be Nothing when the call failed or was cancelled.
        ''' </summary>
        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' The base class keeps the error, the cancel flag and the user state. Result relies on
            ' them to decide whether to throw.
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' This throws if the call was cancelled or failed, with the failure wrapped in a
                ' TargetInvocationException. It must come before reading results, which may be
                ' empty in those cases.
                Me.RaiseExceptionIfNecessary
                ' The cast mirrors the synchronous method, so both paths return the same value for
                ' the same response.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053")>  _
    Public Delegate Sub GetOfferByDealerkeyIDCompletedEventHandler(ByVal sender As Object, ByVal e As GetOfferByDealerkeyIDCompletedEventArgs)

End Namespace
