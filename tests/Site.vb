''' <summary>
''' Reaches the started site over HTTP on 127.0.0.1 and its MariaDB database through the connection
''' string of src/web.config.
''' </summary>
Public Module Site
    Public Const BaseUrl As String = "http://127.0.0.1:8080"
    Public Const PrintUrl As String = BaseUrl & "/Common/PrintPreview.aspx?"
    Public Const BaseCurrency As String = "Rupees"

    Public ReadOnly RepoRoot As String = FindRoot()

    Private Function FindRoot() As String
        Dim Folder As String = AppContext.BaseDirectory
        While Not File.Exists(Path.Combine(Folder, "src", "web.config"))
            Folder = Path.GetDirectoryName(Folder.TrimEnd(Path.DirectorySeparatorChar))
        End While
        Return Folder
    End Function

    Private Function ConnectionString() As String
        Dim Config As XDocument = XDocument.Load(Path.Combine(RepoRoot, "src", "web.config"))
        Return (From e In Config.Descendants("add") Where CStr(e.Attribute("name")) = "CAS" Select CStr(e.Attribute("connectionString"))).First()
    End Function

    ''' <summary>Runs one statement with its values bound as @p0, @p1 ...; returns the last inserted id.</summary>
    Public Function Exec(ByVal Sql As String, ByVal ParamArray Values() As Object) As Long
        Using Con As New MySqlConnector.MySqlConnection(ConnectionString())
            Con.Open()
            Using Cmd As New MySqlConnector.MySqlCommand(Sql, Con)
                For I As Integer = 0 To Values.Length - 1
                    Cmd.Parameters.AddWithValue("@p" & I, Values(I))
                Next
                Cmd.ExecuteNonQuery()
                Return Cmd.LastInsertedId
            End Using
        End Using
    End Function

    Public Function NewCode(ByVal Prefix As String) As String
        Return Prefix & Guid.NewGuid().ToString("N").Substring(0, 10).ToUpperInvariant()
    End Function

    ''' <summary>A hospital of the test's own, named after its code.</summary>
    Public Function NewHospital() As String
        Dim HoCode As String = NewCode("H")
        Exec("INSERT INTO hospital VALUES (@p0, @p1, '1 Lake Road', '555-0100')", HoCode, "Hospital " & HoCode)
        Return HoCode
    End Function

    ''' <summary>Makes Rupees the one base currency, which amounts in words begin with.</summary>
    Public Sub EnsureBaseCurrency()
        Exec("UPDATE currency SET CR_BASE = 'N' WHERE CR_CODE <> 'BASE'")
        Exec("INSERT INTO currency VALUES ('BASE', @p0, 'Y') ON DUPLICATE KEY UPDATE CR_NAME = @p0, CR_BASE = 'Y'", BaseCurrency)
    End Sub

    Public Function NewClient(Optional ByVal FollowRedirects As Boolean = True) As HttpClient
        Return New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer, .AllowAutoRedirect = FollowRedirects})
    End Function

    ''' <summary>A client signed in through the sign-in stand-in.</summary>
    Public Async Function SignIn(ByVal HoCode As String, Optional ByVal UserName As String = "test user") As Task(Of HttpClient)
        Dim Client As HttpClient = NewClient()
        Dim Form As New FormUrlEncodedContent(New Dictionary(Of String, String) From {{"UserName", UserName}, {"HoCode", HoCode}, {"ReturnUrl", "/img/favicon.ico"}})
        Dim Reply As HttpResponseMessage = Await Client.PostAsync(BaseUrl & "/Common/SignIn.aspx", Form)
        Reply.EnsureSuccessStatusCode()
        Return Client
    End Function

    ''' <summary>What the page puts into its print area.</summary>
    Public Function PrintArea(ByVal Html As String) As String
        Dim Start As Integer = Html.IndexOf(">", Html.IndexOf("id=""PrintAreaDiv""")) + 1
        Dim Area As String = Html.Substring(Start, Html.LastIndexOf("<div class=""aspNetHidden"">") - Start).TrimEnd()
        For I As Integer = 1 To 2
            Area = Area.Substring(0, Area.LastIndexOf("</div>")).TrimEnd()
        Next
        Return Area.Trim()
    End Function

    ''' <summary>The text of the print area, its tags dropped and white space folded.</summary>
    Public Function PrintText(ByVal Html As String) As String
        Return Regex.Replace(Regex.Replace(PrintArea(Html), "<[^>]+>", " "), "\s+", " ")
    End Function

    ''' <summary>The page's head, which holds its script.</summary>
    Public Function Head(ByVal Html As String) As String
        Return Html.Substring(0, Html.IndexOf("</head>"))
    End Function

    ''' <summary>The text of a PDF, its white space folded to single spaces.</summary>
    Public Function PdfText(ByVal Pdf As Byte()) As String
        Dim FileName As String = Path.GetTempFileName()
        File.WriteAllBytes(FileName, Pdf)
        Using Reader As Process = Process.Start(New ProcessStartInfo("pdftotext", "-layout """ & FileName & """ -") With {.RedirectStandardOutput = True})
            Dim Text As String = Reader.StandardOutput.ReadToEnd()
            Reader.WaitForExit()
            File.Delete(FileName)
            Return Text.Split(New Char() {" "c, ControlChars.Lf, ControlChars.Cr, ControlChars.FormFeed}, StringSplitOptions.RemoveEmptyEntries).Aggregate(Function(a, b) a & " " & b)
        End Using
    End Function

    ''' <summary>Everything the site has logged.</summary>
    Public Function LogText() As String
        Dim Folder As String = Path.Combine(RepoRoot, "src", "Logs")
        If Not Directory.Exists(Folder) Then Return ""
        Return String.Join("", Directory.GetFiles(Folder).Select(Function(f) File.ReadAllText(f)))
    End Function
End Module
