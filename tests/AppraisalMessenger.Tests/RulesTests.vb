' The rules the jobs rest on that need no server.
Public Class RulesTests

    Private ReadOnly Settings As Global.AppraisalMessenger.My.MySettings = Servers.Settings

    <Fact>
    Public Sub FormatPhoneSplitsTenAndSevenCharactersAndLeavesShortOrBlankInput()
        Assert.Equal("(555) 123-4567", Utility.FormatPhone("5551234567"))
        Assert.Equal("(555) 123-4", Utility.FormatPhone(" 5551234 "))
        Assert.Equal("123456", Utility.FormatPhone(" 123456 "))
        Assert.Null(Utility.FormatPhone("   "))
    End Sub

    <Fact>
    Public Sub EncryptDecryptsBackOnlyWithTheSamePassPhrase()
        Dim s = Settings
        Dim cipher = Utility.Encrypt("T100", s.PassPhrase, s.SaltValue, s.HashAlgorithm, CInt(s.PasswordIterations), s.InitVector, CInt(s.KeySize))
        Assert.NotEqual("T100", cipher)
        Assert.Equal("T100", Utility.Decrypt(cipher, s.PassPhrase, s.SaltValue, s.HashAlgorithm, CInt(s.PasswordIterations), s.InitVector, CInt(s.KeySize)))
        Dim other As String = Nothing
        Try
            other = Utility.Decrypt(cipher, "another phrase", s.SaltValue, s.HashAlgorithm, CInt(s.PasswordIterations), s.InitVector, CInt(s.KeySize))
        Catch ex As Security.Cryptography.CryptographicException
        End Try
        Assert.NotEqual("T100", other)
    End Sub

    <Fact>
    Public Sub SetServiceParamsTakesTheIntervalAndFallsBackToThirtySecondsWithAWarning()
        Dim service As New AppraisalMessenger()
        Try
            Settings("TimeFrequency") = "7"
            service.SetServiceParams()
            Assert.Equal(7000, service.Timer.Interval)

            Settings("TimeFrequency") = "abc"
            service.SetServiceParams()
            Assert.Equal(30000, service.Timer.Interval)
            Dim entry = Servers.LogEntries().Last()
            Assert.Equal(EventLogEntryType.Warning, entry.EntryType)
            Assert.Equal("Error setting Timer frequency.  Frequency has been set to 30 sec.", entry.Message)
        Finally
            Settings("TimeFrequency") = "30"
        End Try
    End Sub

    <Fact>
    Public Sub SqlWithAShortConnectionSettingReportsTheErrorWithoutThrowing()
        Dim sql As New Library._Sql
        Assert.Null(sql.ReturnDataset("stp_Appr_FindRecsForAppraisals 4", "localhost;appraisal;appraisal"))
        Assert.True(sql.IsError)
        Assert.Equal("Invalid connection string", sql.ErrorMessage)
        Assert.Equal(-1L, sql.RecordCount)
        Assert.Equal(-1L, sql.ExecuteSql("stp_appr_UpdateAppraisalFlags 'T1', 1", "localhost|appraisal"))
        Assert.True(sql.IsError)
        Assert.Equal("Invalid connection string", sql.ErrorMessage)
    End Sub

End Class
