' Sends a machine code, license key and assembly version as JSON to a license server and turns the
' JSON reply into a LicenseServerResult. Activate and Verify both go through Post and differ only
' in the endpoint name, which becomes "<base>/<action>.php". The base URL comes from the
' LicenseApiBaseUrl app setting, and IsConfigured vets it before any request is sent. Post returns
' a default "offline" result on transport failure. It passes any readable reply body, including
' one attached to an HTTP error, to ParseServerResponse, so callers always get a non-null result.
Imports System.IO
Imports System.Net
Imports System.Reflection
Imports System.Text
Imports System.Web.Script.Serialization
Imports System.Configuration
Imports System.Globalization

Namespace Services

    Public NotInheritable Class LicenseServerService

        ''' <summary>
        ''' Used for both the response wait and stream reads, so a silent server costs about 3.5
        ''' seconds per call.
        ''' </summary>
        Private Const RequestTimeoutMs As Integer = 3500

        Private Sub New()
        End Sub

        Public Shared Function IsConfigured() As Boolean
            Dim baseUrl = GetBaseUrl()
            If String.IsNullOrWhiteSpace(baseUrl) Then Return False
            ' A URL that still contains "YOUR-DOMAIN", in any letter case, counts as unconfigured.
            If baseUrl.IndexOf("YOUR-DOMAIN", StringComparison.OrdinalIgnoreCase) >= 0 Then Return False
            Return baseUrl.StartsWith("https://", StringComparison.OrdinalIgnoreCase) OrElse
                   baseUrl.StartsWith("http://localhost", StringComparison.OrdinalIgnoreCase) OrElse
                   baseUrl.StartsWith("http://127.0.0.1", StringComparison.OrdinalIgnoreCase)
        End Function

        Public Shared Function Activate(machineCode As String, licenseKey As String) As LicenseServerResult
            Return Post("activate", machineCode, licenseKey)
        End Function

        Public Shared Function Verify(machineCode As String, licenseKey As String) As LicenseServerResult
            Return Post("verify", machineCode, licenseKey)
        End Function

        Public Shared Function GetBaseUrl() As String
            Try
                Dim value = ConfigurationManager.AppSettings("LicenseApiBaseUrl")
                If value Is Nothing Then Return String.Empty
                Return value.Trim().TrimEnd("/"c)
            Catch
                ' Any failure to read configuration yields an empty string, which IsConfigured
                ' treats as not configured.
                Return String.Empty
            End Try
        End Function

        Private Shared Function Post(actionName As String, machineCode As String, licenseKey As String) As LicenseServerResult
            ' This default is what callers see when the server cannot be reached: IsReachable and
            ' Ok are False and Code is "offline".
            Dim result As New LicenseServerResult() With {
                .IsReachable = False,
                .Ok = False,
                .Code = "offline",
                .Message = BilingualUi.L(
                    "Không kết nối được máy chủ bản quyền.",
                    "无法连接许可证服务器。")
            }
            ' No network traffic happens when unconfigured, and Code "not_configured" lets callers
            ' tell this apart from "offline".
            If Not IsConfigured() Then
                result.Code = "not_configured"
                result.Message = BilingualUi.L(
                    "Máy chủ bản quyền chưa được cấu hình.",
                    "尚未配置许可证服务器。")
                Return result
            End If

            Try
                ' This assignment is process-wide and replaces the previous protocol set for every
                ' later connection, not just this request.
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
                Dim serializer As New JavaScriptSerializer()
                Dim body As New Dictionary(Of String, Object) From {
                    {"machine_code", machineCode},
                    {"license_key", licenseKey},
                    {"app_version", GetAppVersion()}
                }
                Dim bytes = Encoding.UTF8.GetBytes(serializer.Serialize(body))
                Dim request = CType(WebRequest.Create(GetBaseUrl() & "/" & actionName & ".php"), HttpWebRequest)
                request.Method = "POST"
                request.ContentType = "application/json; charset=utf-8"
                request.Accept = "application/json"
                request.Timeout = RequestTimeoutMs
                request.ReadWriteTimeout = RequestTimeoutMs
                ' The length is the UTF-8 byte count written below, not the character count, so
                ' non-ASCII keys still match the header.
                request.ContentLength = bytes.Length
                request.UserAgent = "DraviTec/" & GetAppVersion()

                Using requestStream = request.GetRequestStream()
                    requestStream.Write(bytes, 0, bytes.Length)
                End Using

                Using response = CType(request.GetResponse(), HttpWebResponse)
                    result.IsReachable = True
                    Using reader As New StreamReader(response.GetResponseStream(), Encoding.UTF8)
                        Return ParseServerResponse(reader.ReadToEnd(), True)
                    End Using
                End Using
            Catch ex As WebException
                ' HttpWebRequest throws for non-success status codes. The server's JSON body is
                ' still parsed here so that its code and message reach the caller. If reading
                ' fails, control falls through to the offline result.
                If ex.Response IsNot Nothing Then
                    Try
                        Using response = CType(ex.Response, HttpWebResponse)
                            Using reader As New StreamReader(response.GetResponseStream(), Encoding.UTF8)
                                Return ParseServerResponse(reader.ReadToEnd(), True)
                            End Using
                        End Using
                    Catch
                    End Try
                End If
                result.Message = BilingualUi.L(
                    "Không kết nối được máy chủ bản quyền: ",
                    "无法连接许可证服务器： ") & ex.Message
                Return result
            Catch ex As Exception
                result.Message = BilingualUi.L("Lỗi kiểm tra bản quyền online: ", "在线许可证检查错误： ") & ex.Message
                Return result
            End Try
        End Function

        ''' <summary>
        ''' Starts from "invalid_response". Non-JSON text or a null document returns that default
        ''' unchanged. Once parsed, absent fields become empty strings, so a reply of {"ok":true}
        ''' gives Code "active" and an empty Message.
        ''' </summary>
        Private Shared Function ParseServerResponse(json As String, reachable As Boolean) As LicenseServerResult
            Dim result As New LicenseServerResult() With {
                .IsReachable = reachable,
                .Ok = False,
                .Code = "invalid_response",
                .Message = BilingualUi.L(
                    "Phản hồi máy chủ bản quyền không hợp lệ.",
                    "许可证服务器响应无效。")
            }
            Try
                Dim serializer As New JavaScriptSerializer()
                Dim data = serializer.Deserialize(Of Dictionary(Of String, Object))(json)
                If data Is Nothing Then Return result

                result.Ok = GetBoolean(data, "ok")
                result.Code = GetString(data, "code")
                result.Message = GetString(data, "message")
                result.CustomerName = GetString(data, "customer_name")
                result.LicenseId = GetString(data, "license_id")
                result.ExpiryDate = GetString(data, "expiry_date")

                If String.IsNullOrWhiteSpace(result.Code) Then
                    result.Code = If(result.Ok, "active", "rejected")
                End If
                Return result
            Catch
                Return result
            End Try
        End Function

        ''' <summary>
        ''' A missing key or a JSON null gives an empty string; numbers are formatted with the
        ''' invariant culture, so 42 becomes "42".
        ''' </summary>
        Private Shared Function GetString(data As Dictionary(Of String, Object), key As String) As String
            Dim value As Object = Nothing
            If Not data.TryGetValue(key, value) OrElse value Is Nothing Then Return String.Empty
            Return Convert.ToString(value, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Only a JSON boolean true or a string parsing as "true" in any case gives True; a missing
        ''' key, 1 or "yes" gives False.
        ''' </summary>
        Private Shared Function GetBoolean(data As Dictionary(Of String, Object), key As String) As Boolean
            Dim value As Object = Nothing
            If Not data.TryGetValue(key, value) OrElse value Is Nothing Then Return False
            If TypeOf value Is Boolean Then Return CBool(value)
            Dim parsed As Boolean
            Return Boolean.TryParse(Convert.ToString(value, CultureInfo.InvariantCulture), parsed) AndAlso parsed
        End Function

        Private Shared Function GetAppVersion() As String
            Try
                Dim version = Assembly.GetExecutingAssembly().GetName().Version
                If version Is Nothing Then Return "0.0.0.0"
                Return version.ToString()
            Catch
                Return "0.0.0.0"
            End Try
        End Function

    End Class

    ''' <summary>
    ''' Holds the outcome of one server call; ExpiryDate is kept as the server's raw string and is
    ''' not parsed here.
    ''' </summary>
    Public NotInheritable Class LicenseServerResult
        Public Property IsReachable As Boolean
        Public Property Ok As Boolean
        Public Property Code As String
        Public Property Message As String
        Public Property CustomerName As String
        Public Property LicenseId As String
        Public Property ExpiryDate As String
    End Class

End Namespace
