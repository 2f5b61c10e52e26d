Namespace Cylaza.Mediware.CAS.Core
    Public Class GenFunction
        Private Shared ReadOnly LogLock As New Object

        ''' <summary>
        ''' Sends a request with no signed-in session to the sign-in address (the setting SignInUrl),
        ''' carrying the address to come back to; a signed-in one goes on.
        ''' </summary>
        Public Sub CheckSession()
            Dim Context As HttpContext = HttpContext.Current
            If Context.Session("UserName") Is Nothing OrElse Context.Session("HoCode") Is Nothing Then
                Context.Response.Redirect(ConfigurationManager.AppSettings("SignInUrl") & "?ReturnUrl=" & HttpUtility.UrlEncode(Context.Request.RawUrl), True)
            End If
        End Sub

        ''' <summary>
        ''' Appends a dated entry to the day's log file in the folder of the setting LogFolder.
        ''' </summary>
        Public Sub AddToLogFile(ByVal Message As String, ByVal Ex As Exception, ByVal ModuleName As String, ByVal UserCode As String)
            Dim Stamp As DateTime = DateTime.Now
            Dim Entry As New System.Text.StringBuilder
            Entry.Append(Stamp.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & " " & Message)
            If ModuleName <> "" Then Entry.Append(" Module : " & ModuleName)
            If UserCode <> "" Then Entry.Append(" User : " & UserCode)
            Entry.AppendLine()
            If Ex IsNot Nothing Then Entry.AppendLine(Ex.ToString)
            Dim Folder As String = HttpContext.Current.Server.MapPath(ConfigurationManager.AppSettings("LogFolder"))
            SyncLock LogLock
                Directory.CreateDirectory(Folder)
                File.AppendAllText(Path.Combine(Folder, "Log_" & Stamp.ToString("yyyyMMdd") & ".txt"), Entry.ToString)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Fills [HospitalName], [HospitalAddress] and [HospitalPhone] from the row of that hospital,
        ''' or of the signed-in one, Session("HoCode"), where it is empty.
        ''' </summary>
        Public Sub HospitalInformation(ByRef Html As String, ByVal HoCode As String)
            If HoCode = "" Then HoCode = CStr(HttpContext.Current.Session("HoCode"))
            Dim dt As DataTable = Cylaza.Mediware.CAS.Domain.DataAccess.GetTable("SELECT HO_NAME, HO_ADDRESS, HO_PHONE FROM hospital WHERE HO_CODE = @p0", HoCode)
            Dim Row As DataRow = If(dt.Rows.Count > 0, dt.Rows(0), dt.NewRow())
            Html = Html.Replace("[HospitalName]", HttpUtility.HtmlEncode(Row("HO_NAME").ToString))
            Html = Html.Replace("[HospitalAddress]", HttpUtility.HtmlEncode(Row("HO_ADDRESS").ToString))
            Html = Html.Replace("[HospitalPhone]", HttpUtility.HtmlEncode(Row("HO_PHONE").ToString))
        End Sub

        ''' <summary>
        ''' Reads the text in exactly that format; False where it does not fit.
        ''' </summary>
        Public Function ConvertToDate(ByVal Text As String, ByRef Value As Date, ByVal Format As String) As Boolean
            Return DateTime.TryParseExact(Text, Format, System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, Value)
        End Function

        Public Function GetDateString(ByVal Value As Date, ByVal Format As String) As String
            Return Value.ToString(Format, System.Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Registers the script on that page, inside $(document).ready where addScriptTag is True.
        ''' </summary>
        Public Sub RunScript(ByVal Page As Page, ByVal Script As String, Optional ByVal addScriptTag As Boolean = False)
            If (addScriptTag = True) Then
                Script = "$(document).ready(function() {   " + Script + "});"
            End If
            Page.ClientScript.RegisterClientScriptBlock(Page.GetType(), DateTime.Now.ToString("yyyyMMddHHmmss") & Rnd(1500), Script, True)
        End Sub
    End Class
End Namespace
