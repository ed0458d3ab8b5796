Imports System.IO
Imports System.Text.RegularExpressions
Imports MySqlConnector

' The tests share one database, one mailbox and one event log.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Reaches what the service writes to: its database (through MariaDB, with values as
''' parameters), the Maildir that the mail server delivers into, and its event log.
''' </summary>
Public Module Servers

    Public ReadOnly RunId As String = (DateTime.Now.Ticks \ 10000000 Mod 1000000).ToString("000000")

    ''' <summary>
    ''' Under Mono the settings provider finds no entry assembly in the test host's domain, so the
    ''' values of this process's own config file (src/app.config) are handed to My.Settings here.
    ''' </summary>
    Sub New()
        Dim config As New Xml.XmlDocument()
        config.Load(AppDomain.CurrentDomain.SetupInformation.ConfigurationFile)
        For Each setting As Xml.XmlElement In config.SelectNodes("/configuration/applicationSettings/*/setting")
            Settings(setting.GetAttribute("name")) = setting.SelectSingleNode("value").InnerText
        Next
    End Sub

    Friend ReadOnly Property Settings As Global.AppraisalMessenger.My.MySettings
        Get
            Return Global.AppraisalMessenger.My.MySettings.Default
        End Get
    End Property

    Private Function Connect() As MySqlConnection
        Dim f = Settings.ConnStr.Split(","c)
        Dim c As New MySqlConnection(New MySqlConnectionStringBuilder With {.Server = f(0), .Database = f(1), .UserID = f(2), .Password = f(3)}.ConnectionString)
        c.Open()
        Return c
    End Function

    ''' <summary>Runs one statement with @p0, @p1 ... bound to the values given.</summary>
    Public Function Db(sql As String, ParamArray values() As Object) As Object
        Using c = Connect(), cmd As New MySqlCommand(sql, c)
            For i = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>Inserts one row: column names and values, in pairs.</summary>
    Public Sub Insert(table As String, ParamArray pairs() As Object)
        Dim names As New List(Of String), values As New List(Of Object)
        For i = 0 To pairs.Length - 1 Step 2
            names.Add(CStr(pairs(i)))
            values.Add(pairs(i + 1))
        Next
        Db("INSERT INTO " & table & " (" & String.Join(", ", names) & ") VALUES (" &
           String.Join(", ", Enumerable.Range(0, names.Count).Select(Function(i) "@p" & i)) & ")", values.ToArray())
    End Sub

    Public Sub EmptyTables()
        For Each table In {"dealers", "dealeremail", "spanishprofiles", "trades", "tradeequipment", "standardoptions",
                           "condreports", "pageconfig", "pageuicontrols", "appointments", "appointmentcontrols",
                           "dealerweblinks", "dealerlinkcontrols", "oempromos", "dealerpromos", "promosections", "modelurls"}
            Db("DELETE FROM " & table)
        Next
    End Sub

    Public Function LogEntries() As List(Of EventLogEntry)
        Using log As New EventLog("AppraisalMessenger")
            Return log.Entries.Cast(Of EventLogEntry)().ToList()
        End Using
    End Function

    ''' <summary>
    ''' The mails delivered so far whose subject ends with "[transid]": their headers as written
    ''' by the mail server, and the decoded body.
    ''' </summary>
    Public Function MailsFor(transid As String) As List(Of Mail)
        Dim dir = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        While Not Directory.Exists(Path.Combine(dir.FullName, "stubs"))
            dir = dir.Parent
        End While
        Dim found As New List(Of Mail)
        Dim maildir = Path.Combine(dir.FullName, ".run", "maildir", "new")
        If Not Directory.Exists(maildir) Then Return found
        For Each file In Directory.GetFiles(maildir)
            Dim mail As New Mail(IO.File.ReadAllText(file))
            If mail.Header("Subject").EndsWith("[" & transid & "]") Then found.Add(mail)
        Next
        Return found
    End Function

    Public Class Mail
        Public ReadOnly Headers As String
        Public ReadOnly Body As String

        Public Sub New(text As String)
            text = text.Replace(vbCrLf, vbLf)
            Dim split = text.IndexOf(vbLf & vbLf)
            Headers = Regex.Replace(text.Substring(0, split), "\n[ \t]+", " ")
            Body = text.Substring(split + 2)
            ' Mono sends a body in 7 bits as it is, and any other in base64.
            If Header("Content-Transfer-Encoding").ToLower() = "base64" Then
                Body = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(Body))
            End If
        End Sub

        Public Function Header(name As String) As String
            Dim m = Regex.Match(Headers, "^" & name & ":\s*(.*)$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
            Return If(m.Success, m.Groups(1).Value.Trim(), "")
        End Function
    End Class

End Module
