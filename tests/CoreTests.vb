Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports GaldeLio.MLCore5
Imports Xunit

Public Class CoreTests

    <Fact>
    Public Sub CatalogueWritesMovesAndReadsBackEntries()
        Dim file = ___BRGeneral.GetTempFilename("cat")
        Dim cat As New Catalogue
        cat.Items.Add(New Catalogue.CatalogueEntry(1, "Studio A", "Data Source=127.0.0.1;User ID=u;Password=p"))
        cat.Items.Add(New Catalogue.CatalogueEntry(2, "Studio B", "Data Source=127.0.0.1;Integrated Security=True"))
        cat.Items.Add(New Catalogue.CatalogueEntry(3, "News", "Data Source=srv2;User ID=u;Password=p") With {.ClientOverridePath = "\\srv2\news", .UseClientOverridePath = True})
        cat.MoveItem(2, 0)
        Assert.True(cat.Write(file))

        Dim back As New Catalogue
        Assert.True(back.Read(file))

        Assert.Equal({"News", "Studio A", "Studio B"}, back.Items.Select(Function(e) e.Name))
        Assert.Equal({3, 1, 2}, back.Items.Select(Function(e) e.ID))
        Assert.Equal("\\srv2\news", back.Items(0).ClientOverridePath)
        Assert.Equal("127.0.0.1 {SQL Server Auth}", back.Items(1).ConnectionStrShort)
        Assert.False(back.BeenEdited)
    End Sub

    <Fact>
    Public Sub CryptoAESDecryptsWhatItEncrypted()
        Dim secret = CryptoAES.Encrypt("pässword 1", "CRYPTO_PASSPHRASE", "CRYPTO_SALT", "CRYPTO_IV_16CHAR")
        Assert.NotEqual("pässword 1", secret)
        Assert.Equal("pässword 1", CryptoAES.Decrypt(secret, "CRYPTO_PASSPHRASE", "CRYPTO_SALT", "CRYPTO_IV_16CHAR"))
    End Sub

    <Fact>
    Public Sub SQLConnSettingsBuildsAndParsesAConnectionString()
        Dim built As New SQLConnSettings With {.ServerNameInstance = "127.0.0.1,14330", .AuthenticationMode = SQLConnSettings.SQLAuthMode.SQLAuthentication,
            .LoginName = "logger", .Password = "pw", .AdditionalParameters = "Initial Catalog=MyriadLogging"}
        built.UpdateAdvancedString()

        Dim parsed As New SQLConnSettings With {.AdvancedSettingsString = built.AdvancedSettingsString}

        Assert.Equal("127.0.0.1,14330", parsed.ServerNameInstance)
        Assert.Equal(SQLConnSettings.SQLAuthMode.SQLAuthentication, parsed.AuthenticationMode)
        Assert.Equal("logger", parsed.LoginName)
        Assert.Equal("pw", parsed.Password)
        Assert.Equal("MyriadLogging", New SqlClient.SqlConnectionStringBuilder(parsed.AdditionalParameters).InitialCatalog)
        parsed.UpdateAdvancedString()
        Assert.Equal(built.AdvancedSettingsString, parsed.AdvancedSettingsString)
    End Sub

    <Fact>
    Public Sub LoggingAudioFormatReadsFormatNamesAndNumbers()
        Dim byName = LoggingAudioFormat.FromString("Format=""WAV"" Channels=""2"" Frequency=""44100"" BitRate=""128"" BitsPerSample=""16""")
        Dim byNumber = LoggingAudioFormat.FromString(byName.ToString.Replace("""WAV""", """1"""))

        Assert.Equal(byName, byNumber)
        Assert.Equal(".wav", byNumber.Extension)
        Assert.Null(LoggingAudioFormat.FromString(byName.ToString.Replace("""WAV""", """99""")))
        Assert.Null(LoggingAudioFormat.FromString("Format=""MP3"" Channels=""2"""))
    End Sub

    <Fact>
    Public Sub NowPlayingServerTakesATextNoticeEndingInCrLf()
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()

        Using server As New NowPlayingServer With {.Port = CUShort(port)}
            Dim received As String = Nothing
            AddHandler server.DataReceived, Sub(sender, e) received = e.Description
            server.Start()
            Using client As New TcpClient("127.0.0.1", port)
                Dim bytes = Text.Encoding.UTF8.GetBytes("Café del Mar" & vbCrLf & vbCrLf)
                client.GetStream.Write(bytes, 0, bytes.Length)
                Threading.SpinWait.SpinUntil(Function() received IsNot Nothing, 5000)
            End Using
            server.Stop()
            Assert.Equal("Café del Mar", received)
        End Using
    End Sub

End Class
