Imports System
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Net.Mail
Imports System.Collections.Specialized
Imports System.Threading
Imports System.Security
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security


Imports CodeSignTest.FileLib
Imports CodeSignTest.CryptoLib


Namespace CodeSignLib

''' <summary>
''' Every field is Shared, so all instances of this COM-visible class use one server address, cookie
''' jar, mutex and set of state flags. Init must run before AutoLogin or AutoCodeSign. Destroy
''' clears that state, and until Init runs again both of those calls return VB_STATE_INVALID.
''' </summary>
<ComVisible(True)> _
Public Class CodeSign

    Declare Function GetTickCount Lib "kernel32" () As Int64

    ''' <summary>
    ''' Created by Init and attached to the login and upload requests. Cookies returned by the login
    ''' response are added here, so later uploads carry the same session cookies.
    ''' </summary>
    Private Shared CookieJar As CookieContainer

    ''' <summary>
    ''' Assigned by AutoLogin and FreeSessionResource. SendFileToCodeSign passes it to
    ''' HttpUploadFile, which replaces it locally with a new request.
    ''' </summary>
    Private Shared Request As HttpWebRequest
    Private Shared Response As HttpWebResponse
    ''' <summary>
    ''' Holds the text of the latest login or upload response. AutoLogin cuts it to its first line
    ''' before comparing it.
    ''' </summary>
    Private Shared ResponseFromServer As String

    Private Shared CodeSignServer_IP As String
    Private Shared CodeSignServer_Port As String

    ''' <summary>
    ''' Set True only when AutoLogin receives the exact success line, and cleared by Init, Destroy
    ''' and a failed login.
    ''' </summary>
    Private Shared Auth_state As Boolean
    ''' <summary>
    ''' True between a successful Init and Destroy. AutoLogin and AutoCodeSign check it before
    ''' touching the mutex, which is Nothing outside that window.
    ''' </summary>
    Private Shared Init_state As Boolean


    'unit: ms
    Private Shared SessionTimeout As Integer

    ''' <summary>
    ''' Milliseconds from Environment.TickCount, recorded when AutoLogin takes the mutex. Init and
    ''' Destroy reset it to 0.
    ''' </summary>
    Private Shared StartTick As Integer

    ''' <summary>
    ''' An unnamed mutex, so it only serialises callers inside this process. AutoLogin and
    ''' AutoCodeSign hold it for their whole run and release it in Finally only if they acquired it.
    ''' </summary>
    Private Shared mut As System.Threading.Mutex

    ''' <summary>
    ''' Every public entry point returns 0 on success or one of these negative codes. Retries are
    ''' driven only by the two checksum codes, -12 and -13.
    ''' </summary>
    Public Const VB_SUCCESS As Integer = 0
    Public Const VB_ARGU_INVALID  As Integer = -1
    Public Const VB_RUN_EXCEPTION_FAILED  As Integer = -2
    Public Const VB_LOGIN_FAILED  As Integer = -3
    Public Const VB_SEARCH_DATA_IS_NULL  As Integer = -4
    Public Const VB_STATE_INVALID  As Integer = -5
    Public Const VB_EXEC_EXCEPTION  As Integer = -6
    Public Const VB_SESSION_TIMEOUT  As Integer = -7
    Public Const VB_RESP_EMPTY  As Integer = -8
    Public Const VB_CODE_SIGN_FAILED  As Integer = -9
    Public Const VB_WRITE_DATA_FAILED  As Integer = -10
    Public Const VB_BIN_FILE_NOT_EXIST  As Integer = -11
    Public Const VB_TOKEN_INVALID  As Integer = -11
    Public Const VB_SERVER_CMP_CHECKSUM_FAILED  As Integer = -12
    Public Const VB_HOST_CMP_CHECKSUM_FAILED  As Integer = -13

    Public Const VB_USER_PWD_IS_INVALID As Integer = -14

    Public Const VB_USER_ID_IS_INVALID As Integer = -15

    Public Const VB_USER_AUTH_FAIL As Integer = -16

    Public Const VB_OTHERS_FAILED As Integer = -17

    Public Const VB_USER_PC_IP_ADDR_INVALID As Integer = -18
    Public Const VB_USER_PC_IP_ADDR_UNRECOGNIZED As Integer = -19

    Public Const VB_USER_PC_GET_LOCAL_IP_FAIL As Integer = -20

    Public Const VB_AUTO_LOGIN_RUN_FAILED As Integer = -21


    ''' <summary>
    ''' Number of attempts allowed per image in AutoCodeSign, counting the first attempt.
    ''' </summary>
    Public Const MAX_RETRY As Integer = 10

    Public Function Init(ByVal CodeSignServerIP As String, ByVal CodeSignServerPort As String, ByVal Timeout As String) As Integer

        Dim Tokens As String()
        Dim Separators As String()

        If CodeSignServerIP = "" Or IsNothing(CodeSignServerIP) Then
            Return VB_ARGU_INVALID
        End If

        If CodeSignServerPort = "" Or IsNothing(CodeSignServerPort) Then
            Return VB_ARGU_INVALID
        End If

        If Timeout <= 0 Then
            Return VB_ARGU_INVALID
        End If

        ' Timeout is given in seconds and stored in milliseconds. For example, "30" becomes 30 *
        ' 1000 = 30000.
        SessionTimeout = Convert.ToInt32(Timeout) * 1000

        CookieJar = New CookieContainer()

        Request = Nothing
        Response = Nothing
        ResponseFromServer = Nothing

        ' Splitting on CRLF or LF and keeping token 0 keeps only the text before the first line
        ' break. For example, "host\r\nrest" becomes "host"; a value with no break is kept whole.
        Separators = {vbCrLf, vbLf}

        Tokens = CodeSignServerIP.Split(Separators, StringSplitOptions.None)
        CodeSignServer_IP = Tokens(0)

        Tokens = CodeSignServerPort.Split(Separators, StringSplitOptions.None)
        CodeSignServer_Port = Tokens(0)

        ' A new mutex is created on each Init. Callers already waiting on the previous one keep
        ' their own reference to it.
        mut = New Mutex()

        System.Net.ServicePointManager.ServerCertificateValidationCallback = AddressOf ValidateCertificate

        Auth_state = False
        Init_state = True

        StartTick = 0
        Return VB_SUCCESS

    End Function

    ''' <summary>
    ''' Tears down the shared session state. If FreeSessionResource returns an error, the state is
    ''' left as it is.
    ''' </summary>
    Public Function Destroy() As Integer

        Dim ret As Integer
        ' This callback is process-wide, so clearing it affects every HTTPS request in the
        ' process, not only this class.
        System.Net.ServicePointManager.ServerCertificateValidationCallback = Nothing

        ret = FreeSessionResource()
        If ret <> VB_SUCCESS Then
            Return ret
        End If

        If Not IsNothing(Response) Then
            Response.Close()
        End If

        CookieJar = Nothing
        Request = Nothing
        Response = Nothing
        mut = Nothing
        ' After this line, AutoLogin and AutoCodeSign return VB_STATE_INVALID before using the
        ' now-Nothing mutex.
        Init_state = False
        Auth_state = False
        SessionTimeout = 0
        StartTick = 0
        Return VB_SUCCESS

    End Function


    ''' <summary>
    ''' Accepts a server certificate only when the SSL policy check reports no errors at all.
    ''' </summary>
    Function ValidateCertificate(ByVal sender As Object, ByVal certificate As X509Certificate, ByVal chain As X509Chain, ByVal sslPolicyErrors As SslPolicyErrors) As Boolean
        Return sslPolicyErrors = System.Net.Security.SslPolicyErrors.None
    End Function

    ''' <summary>
    ''' Builds a request for the FreeResourceForDll endpoint in the shared Request field and returns
    ''' VB_SUCCESS.
    ''' </summary>
    Private Function FreeSessionResource() As Integer

        Request = WebRequest.Create("https://" + CodeSignServer_IP + ":" + CodeSignServer_Port + "/codesign/FreeResourceForDll")

        Return VB_SUCCESS

    End Function

    ''' <summary>
    ''' Logs in by posting the trimmed credentials and PC identity as a form to UserAuthForDll.
    ''' Auth_state is set from the first line of the reply. Any exception becomes
    ''' VB_AUTO_LOGIN_RUN_FAILED, and the mutex is released in Finally.
    ''' </summary>
    Function AutoLogin(ByVal UserID As String, ByVal UserSecurePwd As SecureString, ByVal bDecrypt As Boolean, ByVal PC_UserId As String, ByVal PC_IP As String, ByVal PC_Mac_Addr As String) As Integer

        Dim bMutex As Boolean

        bMutex = False

        Try

            Dim sData As String
            Dim formBytes As Byte()
            Dim stream As System.IO.Stream

            Dim Tokens As String()
            Dim Separators As String()

            Dim UID As String
            Dim UserPwd As String
            Dim DecryptPwd As String

            ' In VB a Nothing string compares equal to "", so the first test already rejects
            ' Nothing.
            If UserID = "" Or IsNothing(UserID) Then
                Return VB_ARGU_INVALID
            End If

            If PC_UserId = "" Or IsNothing(PC_UserId) Then
                Return VB_ARGU_INVALID
            End If

            If PC_IP = "" Or IsNothing(PC_IP) Then
                Return VB_ARGU_INVALID
            End If

            If PC_Mac_Addr = "" Or IsNothing(PC_Mac_Addr) Then
                Return VB_ARGU_INVALID
            End If

            If IsNothing(UserSecurePwd) Then
                Return VB_ARGU_INVALID
            End If

            If Init_state = False Then
                Return VB_STATE_INVALID
            End If

            ' Blocks until no other AutoLogin or AutoCodeSign in this process holds the mutex.
            mut.WaitOne()
            bMutex = True
            ' Masking with Int32.MaxValue clears the sign bit, so the stored tick count is never
            ' negative after TickCount wraps.
            StartTick = Environment.TickCount And Int32.MaxValue

            ' The SecureString is turned into an ordinary managed string here. When bDecrypt is
            ' set, that string is passed through AESAlgorithm.Decrypt before use.
            DecryptPwd = GetPassword(UserSecurePwd)
            If bDecrypt Then
                Dim AESAlgo As CryptoLib.AESAlgorithm = New CryptoLib.AESAlgorithm
                DecryptPwd = AESAlgo.Decrypt(DecryptPwd)
            End If

            Separators = {vbCrLf, vbLf}

            Tokens = UserID.Split(Separators, StringSplitOptions.None)
            UID = Tokens(0)

            Tokens = DecryptPwd.Split(Separators, StringSplitOptions.None)
            UserPwd = Tokens(0)

            Tokens = PC_UserId.Split(Separators, StringSplitOptions.None)
            PC_UserId = Tokens(0)

            Tokens = PC_IP.Split(Separators, StringSplitOptions.None)
            PC_IP = Tokens(0)

            Tokens = PC_Mac_Addr.Split(Separators, StringSplitOptions.None)
            PC_Mac_Addr = Tokens(0)

            Request = WebRequest.Create("https://" + CodeSignServer_IP + ":" + CodeSignServer_Port + "/codesign/UserAuthForDll")

            ' The field names here match those that SendFileToCodeSign sends as multipart
            ' parameters.
            sData = "user_id=" + WebUtility.UrlEncode(UID) + "&user_password=" + WebUtility.UrlEncode(UserPwd) + "&pc_userid=" + WebUtility.UrlEncode(PC_UserId) + "&pc_ip=" + WebUtility.UrlEncode(PC_IP) + "&pc_mac_addr=" + WebUtility.UrlEncode(PC_Mac_Addr)

            formBytes = Encoding.UTF8.GetBytes(sData)
            With Request
                .KeepAlive = True
                ' HTTP/1.0 with an explicit ContentLength, so the form body is sent unchunked.
                .ProtocolVersion = HttpVersion.Version10

                .Method = "POST"
                .AllowAutoRedirect = False
                .ContentType = "application/x-www-form-urlencoded"
                .ContentLength = formBytes.Length
                .CookieContainer = CookieJar
                ' 300000 ms is a five-minute limit for the request.
                .Timeout = 300000
            End With

            stream = Request.GetRequestStream()

            stream = Request.GetRequestStream()
            stream.Write(formBytes, 0, formBytes.Length)
            stream.Close()

            ' The response cookies are stored in the shared jar so HttpUploadFile can send them
            ' back on uploads.
            Response = Request.GetResponse()
            CookieJar.Add(Response.Cookies)

            stream = Response.GetResponseStream()
            Dim sr As New System.IO.StreamReader(stream)

            ResponseFromServer = sr.ReadToEnd()

            Tokens = ResponseFromServer.Split(Separators, StringSplitOptions.None)

            ResponseFromServer = Tokens(0)
            ' Only an exact match of the first response line counts as success. Any other text
            ' gives VB_LOGIN_FAILED.
            If ResponseFromServer = "User Authentication Success" Then
                Auth_state = True
            Else
                Auth_state = False
                sr.Close()
                Return VB_LOGIN_FAILED
            End If

            Console.WriteLine("AutoLogin Success.")

            sr.Close()


        Catch e As Exception
            Return VB_AUTO_LOGIN_RUN_FAILED
        Finally
            ' bMutex guards against calling ReleaseMutex when an early return happened before
            ' WaitOne, which would throw on a mutex not held.
            If Not IsNothing(mut) Then
                If bMutex = True Then
                    mut.ReleaseMutex()
                End If
            End If
        End Try

        Return VB_SUCCESS

    End Function

    ''' <summary>
    ''' Posts one multipart/form-data body: each extra parameter as a text part, then the attachment
    ''' bytes under fileParameterName. Returns the response body text, including the body of an HTTP
    ''' error response. It returns "" if no body could be read.
    ''' </summary>
    Function HttpUploadFile(ByVal request As HttpWebRequest, ByVal uri As String, ByVal AttachmentFileName As String, ByVal AttachmentData As Byte(), ByVal fileParameterName As String, ByVal contentType As String, ByVal otherParameters As NameValueCollection) As String

        ' The boundary is made unique per call by appending the current tick count in hex.
        Dim boundary As String = "----WebKitFormBoundary" + DateTime.Now.Ticks.ToString("x")
        Dim boundarybytes As Byte()
        Dim newLine As String = vbCrLf
        ' Each delimiter starts with a line break. That break ends the previous part, and before
        ' the first part it is allowed as preamble.
        boundarybytes = System.Text.Encoding.ASCII.GetBytes(newLine + "--" + boundary + newLine)

        ' The request passed in is ignored and replaced. Only the shared CookieJar carries session
        ' state into the upload.
        request = DirectCast(WebRequest.Create(uri), HttpWebRequest)

        request.ContentType = "multipart/form-data; boundary=" + boundary


        request.Method = "POST"
        request.KeepAlive = True
        request.ProtocolVersion = HttpVersion.Version10 'To avoid 411 error.
        request.CookieContainer = CookieJar
        request.Timeout = 300000

        ' Buffering lets the framework measure the whole body and send a Content-Length, which
        ' HTTP/1.0 needs.
        request.AllowWriteStreamBuffering = True

        Using requestStream As Stream = request.GetRequestStream()
            Dim formDataTemplate As String = "Content-Disposition: form-data; name=""{0}""{1}{1}{2}"
            'This are additional parameters (UNICODE content)
            Dim Paramstring As String
            Dim currentByteForm As Byte()

            ' Parameter values are encoded as UTF-8. Keys come out in the collection's insertion
            ' order.
            For Each key As String In otherParameters.Keys
                requestStream.Write(boundarybytes, 0, boundarybytes.Length)
                Paramstring = String.Format(formDataTemplate, key, newLine, otherParameters(key))
                currentByteForm = System.Text.Encoding.UTF8.GetBytes(Paramstring)
                requestStream.Write(currentByteForm, 0, currentByteForm.Length)

            Next key

            'Add all files

            requestStream.Write(boundarybytes, 0, boundarybytes.Length)

            ' The filename header tells the server which name to store the upload under.
            ' SendFileToCodeSign later downloads the result by that same name.
            Dim headerTemplate As String = "Content-Disposition: form-data; name=""{0}""; filename=""{1}""{2}Content-Type: {3}{2}{2}"
            Dim fileHeader As String
            fileHeader = String.Format(headerTemplate, fileParameterName, AttachmentFileName, newLine, contentType)

            Dim fileHeaderBytes As Byte()
            fileHeaderBytes = System.Text.Encoding.UTF8.GetBytes(fileHeader)

            requestStream.Write(fileHeaderBytes, 0, fileHeaderBytes.Length)

            'this is the content of the attachment file

            requestStream.Write(AttachmentData, 0, AttachmentData.Length)


            ' The closing delimiter adds "--" after the boundary, which marks the end of the
            ' multipart body.
            Dim trailer As Byte() = System.Text.Encoding.ASCII.GetBytes(newLine + "--" + boundary + "--" + newLine)
            requestStream.Write(trailer, 0, trailer.Length)

        End Using

        Dim response As WebResponse = Nothing

        Dim responseStr As String
        responseStr = ""

        Try
            ' Exceptions from writing the body happen above and outside this Try, so they reach
            ' the caller unhandled.
            response = request.GetResponse()
            Dim responseStream As Stream = response.GetResponseStream()
            Dim responseReader As New StreamReader(responseStream)
            responseStr = responseReader.ReadToEnd()
            responseStream.Close()
            response.Close()
        Catch [error] As WebException
            ' A WebException for a non-success status still carries the server's response. Its
            ' body is returned so the caller can match error phrases in it.
            response = [error].Response
            If response IsNot Nothing Then
                Using reader As New StreamReader(response.GetResponseStream())
                    responseStr = reader.ReadToEnd()
                End Using
                response.Close()
            End If
        Catch ex As Exception
            ' Any other failure is only logged, and "" is returned. SendFileToCodeSign maps "" to
            ' VB_RESP_EMPTY.
            System.Console.WriteLine(ex.Message)
        Finally
            response = Nothing
        End Try

        Return responseStr


    End Function

    ''' <summary>
    ''' Returns the text after the last two-character "\\" sequence in FilePath. In VB, "\\" is two
    ''' literal backslashes, not an escape.
    ''' </summary>
    Private Function GetFilename(ByVal FilePath As String) As String

        Dim idx As Integer
        Dim LastSlashPos As Integer
        Dim TmpFilePath As String

        TmpFilePath = ""
        idx = FilePath.IndexOf("\\")
        LastSlashPos = 0
        While True
            If idx <> (-1) Then
                idx = FilePath.IndexOf("\\", idx + 1)
                If idx <> (-1) Then
                    LastSlashPos = idx
                End If
            Else
                ' Traced for "a\\b\\c" (7 characters): the first search finds index 1, the next
                ' finds 4 and stores it, the next finds none, so Substring(6, 1) gives "c".
                TmpFilePath = FilePath.Substring(LastSlashPos + 2, Len(FilePath) - (LastSlashPos + 2))
                Console.WriteLine("TmpFilePath: " + TmpFilePath)
                Exit While
            End If
        End While

        Return TmpFilePath
    End Function

    ''' <summary>
    ''' Signs one image in these steps: read it, stamp a CRC into bytes 44–47, upload it under a
    ''' random name, map the reply to a code, download the .sig.bin result, and check its embedded
    ''' CRC. On success the result is saved as FilePath + ".sig.bin". Short files, a missing file or
    ''' a failed download raise exceptions that reach the caller.
    ''' </summary>
    Public Function SendFileToCodeSign(ByVal ExeVersion As String, ByVal ID As String, ByVal Pwd As String, ByVal PC_UserId As String, ByVal PC_IP As String, ByVal PC_Mac_Addr As String, ByVal Location_Id As Integer, ByVal FilePath As String, ByVal Email As String) As Integer
        Dim FileData As Byte()
        Dim fs As FileStream
        Dim bytesRead As Integer
        Dim SigData As Byte()

        Dim CheckSum As UInteger
        Dim CheckSumBytes As Byte()
        Dim ReturnFilePath As String
        Dim formParameters As NameValueCollection
        Dim ret As Integer
        Dim fileWriteRet As Boolean
        Dim contentType As String
        Dim SvrChecksum As Byte()

        If FilePath = "" Then
            Return VB_ARGU_INVALID
        End If

        ReturnFilePath = ""
        bytesRead = 0

        ' A missing or locked file throws here. AutoCodeSign turns that into
        ' VB_RUN_EXCEPTION_FAILED.
        fs = New FileStream(FilePath, FileMode.Open, FileAccess.Read)
        ' A VB array bound is the upper index, so Length - 1 gives a buffer as long as the file.
        FileData = New Byte(fs.Length - 1) {}
        bytesRead = fs.Read(FileData, 0, FileData.Length)
        fs.Close()


        'checksum the FileData before send to CodeSign Server
        CheckSum = &H0
        ' The image must be at least 48 bytes, or these writes throw. Byte 21 is set to 1, and
        ' bytes 44–47 are zeroed so the CRC is computed with that field empty.
        FileData(21) = 1
        FileData(44) = 0
        FileData(45) = 0
        FileData(46) = 0
        FileData(47) = 0

        CheckSum = Crc32.ComputeChecksum(FileData)
        CheckSumBytes = BitConverter.GetBytes(CheckSum)

        ' BitConverter writes the CRC into bytes 44–47 in machine byte order, which is least
        ' significant byte first on x86.
        For i As Integer = 0 To CheckSumBytes.Length - 1 Step 1
            FileData(44 + i) = CheckSumBytes(i)
        Next


        contentType = "application/octet-stream"

        formParameters = New NameValueCollection()
        'Copy the following into the other parameters if nessesary  

        formParameters.Add("user_id", ID)
        formParameters.Add("user_password", Pwd)
        formParameters.Add("pc_userid", PC_UserId)
        formParameters.Add("pc_ip", PC_IP)
        formParameters.Add("pc_mac_addr", PC_Mac_Addr)
        formParameters.Add("Recv_Email", Email)
        formParameters.Add("ExeVersion", ExeVersion)

        ' Each attempt gets a new random suffix, so a retry never reuses an earlier server file
        ' name. For example, "app.bin" becomes "app.bin_CS_" plus a random name.
        ReturnFilePath = System.IO.Path.GetFileName(FilePath) + "_CS_" + System.IO.Path.GetRandomFileName()
        ResponseFromServer = HttpUploadFile(Request, "https://" + CodeSignServer_IP + ":" + CodeSignServer_Port + "/codesign/CodeSignForDll3", ReturnFilePath, FileData, "data", contentType, formParameters)

        ' "" means HttpUploadFile got no readable body, because of a failure with no response or
        ' an exception other than WebException.
        If ResponseFromServer = "" Then
            Return VB_RESP_EMPTY
        End If

        ret = CheckErrorCode(ResponseFromServer)
        If ret <> VB_SUCCESS Then
            Return ret
        End If

        ' The signed image is fetched by the upload name plus ".sig.bin". If the fetch fails,
        ' GetURLDataBin returns Nothing, which is reported as an empty response.
        SigData = GetURLDataBin("https://" + CodeSignServer_IP + ":" + CodeSignServer_Port + "/codesign/data/" + ReturnFilePath + ".sig.bin")
        If SigData Is Nothing Then
            Return VB_RESP_EMPTY
        End If

        'Checksum these sigdata
        ReDim SvrChecksum(4)
        ' The server's CRC is taken from bytes 44–47 before they are zeroed for the local check.
        SvrChecksum(0) = SigData(44)
        SvrChecksum(1) = SigData(45)
        SvrChecksum(2) = SigData(46)
        SvrChecksum(3) = SigData(47)

        ' The signed image is kept as downloaded for saving. Bytes 21 and 44–47 are zeroed in
        ' SigData so the local CRC covers the image with those fields empty.
        Dim SignedImage As Byte() = SigData.Clone()
        SigData(21) = 0
        SigData(44) = 0
        SigData(45) = 0
        SigData(46) = 0
        SigData(47) = 0
        CheckSum = Crc32.ComputeChecksum(SigData)
        CheckSumBytes = BitConverter.GetBytes(CheckSum)

        ' The stored bytes are compared in reverse order, so the signed image is expected to hold
        ' its CRC most significant byte first. For example, CRC 0x11223344 must appear as 11 22 33
        ' 44.
        If (SvrChecksum(0) <> CheckSumBytes(3)) Or (SvrChecksum(1) <> CheckSumBytes(2)) Or (SvrChecksum(2) <> CheckSumBytes(1)) Or (SvrChecksum(3) <> CheckSumBytes(0)) Then
            Return VB_HOST_CMP_CHECKSUM_FAILED
        End If


        ' Writes beside the source file as FilePath + ".sig.bin". The source file itself is never
        ' modified.
        fileWriteRet = WriteDataBufToFile(FilePath, SignedImage)

        If fileWriteRet = False Then
            Return VB_WRITE_DATA_FAILED
        End If

        Return VB_SUCCESS

    End Function

    ''' <summary>
    ''' Maps server reply text to a return code by searching for fixed phrases. The search is
    ''' case-sensitive.
    ''' </summary>
    Function CheckErrorCode(ByVal ResponseStr As String) As Integer

        Dim found_index As Integer
        ' The phrases are tested in a fixed order, so "Code Signing Success" wins even when other
        ' phrases also appear. After that, checksum failure is checked before the credential
        ' errors.
        found_index = ResponseStr.IndexOf("Code Signing Success")
        If found_index >= 0 Then
            Return VB_SUCCESS
        Else
            If found_index = (-1) Then

                found_index = ResponseStr.IndexOf("Compare checksum fail")
                If found_index >= 0 Then
                    Return VB_SERVER_CMP_CHECKSUM_FAILED
                Else

                    found_index = ResponseStr.IndexOf("User Password is invalid")
                    If found_index >= 0 Then
                        Return VB_USER_PWD_IS_INVALID
                    Else
                        found_index = ResponseStr.IndexOf("User ID is invalid")
                        If found_index >= 0 Then
                            Return VB_USER_ID_IS_INVALID
                        Else

                            found_index = ResponseStr.IndexOf("User Authentication Fail")
                            If found_index >= 0 Then
                                Return VB_USER_AUTH_FAIL
                            Else

                                found_index = ResponseStr.IndexOf("code sign fail")
                                If found_index >= 0 Then
                                    Return VB_CODE_SIGN_FAILED
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If

        ' Reached when no known phrase appears, including for a reply with an unexpected wording.
        Return VB_OTHERS_FAILED

    End Function


    ''' <summary>
    ''' Writes DataBuf to FilePath + ".sig.bin" and returns True. An I/O failure throws rather than
    ''' returning False.
    ''' </summary>
    Function WriteDataBufToFile(ByVal FilePath As String, ByVal DataBuf As Byte()) As Boolean

        ' File.OpenWrite does not truncate, so an older and longer file would keep its trailing
        ' bytes unless it is deleted first.
        If IO.File.Exists(FilePath + ".sig.bin") Then
            IO.File.Delete(FilePath + ".sig.bin")
        End If

        Dim oFileStream As IO.FileStream
        oFileStream = System.IO.File.OpenWrite(FilePath + ".sig.bin")
        oFileStream.Write(DataBuf, 0, DataBuf.Length)
        Call oFileStream.Close()

        Return True

    End Function


    Function GetURLDataBin(ByVal URL As String) As Byte()

        Try
            Dim Request As HttpWebRequest
            Dim Response As HttpWebResponse

            ' A plain GET with a new request that does not use the shared CookieJar.
            Request = WebRequest.Create(URL)
            Response = Request.GetResponse()

            Dim Rs As Stream
            Rs = Response.GetResponseStream()


            ' The array has 4097 elements, but at most 4096 bytes are read per call.
            Dim readBuff(4096) As Byte
            Dim memStream = New MemoryStream()

            Dim count As Integer
            ' Read returns 0 only at end of stream, so the loop collects the whole body however
            ' many chunks it arrives in.
            Do
                count = Rs.Read(readBuff, 0, 4096)

                If count > 0 Then
                    memStream.Write(readBuff, 0, count)
                End If

            Loop While count > 0

            Rs.Close()
            Response.Close()

            Return memStream.ToArray()

        Catch ex As Exception
            ' Any failure, including an HTTP error status, is reported as Nothing rather than
            ' thrown.
            Return Nothing
        Finally

        End Try

    End Function


    Private Function SendFileToCodeSign2() As Integer

        Return VB_SUCCESS
    End Function

    Public Function AutoCodeSign2() As Integer

        Dim ret As Integer
        ret = SendFileToCodeSign2()

        Return VB_SUCCESS

    End Function

    ''' <summary>
    ''' Signs the A image, then the optional B and C images, in that order, holding the mutex for
    ''' the whole run. Each image gets up to MAX_RETRY attempts when either checksum comparison
    ''' fails. Any other error stops at once, so images signed earlier keep their saved results.
    ''' Auth_state is not consulted, because the credentials travel in every upload form.
    ''' </summary>
    Public Function AutoCodeSign(ByVal ExeVersion As String, ByVal UserID As String, ByVal UserSecurePwd As SecureString, ByVal bDecrypt As Boolean, ByVal PC_UserId As String, ByVal PC_IP As String, ByVal PC_Mac_Addr As String, ByVal Email As String, ByVal Location_Id As Integer, ByVal ABinFilePath As String, ByVal BBinFilePath As String, ByVal CBinFilePath As String) As Integer

        Dim bMutex As Boolean

        bMutex = False

        Try

            Dim UID As String
            Dim UserPwd As String
            Dim DecryptPwd As String

            Dim Tokens As String()
            Dim Separators As String()

            Dim retry As Integer

            If ExeVersion = "" Or IsNothing(ExeVersion) Then
                Return VB_ARGU_INVALID
            End If

            If UserID = "" Or IsNothing(UserID) Then
                Return VB_ARGU_INVALID
            End If

            If PC_UserId = "" Or IsNothing(PC_UserId) Then
                Return VB_ARGU_INVALID
            End If

            If PC_IP = "" Or IsNothing(PC_IP) Then
                Return VB_ARGU_INVALID
            End If

            If PC_Mac_Addr = "" Or IsNothing(PC_Mac_Addr) Then
                Return VB_ARGU_INVALID
            End If

            If IsNothing(UserSecurePwd) Then
                Return VB_ARGU_INVALID
            End If

            If Init_state = False Then
                Return VB_STATE_INVALID
            End If

            If Email = "" Or IsNothing(Email) Then
                Return VB_ARGU_INVALID
            End If

            If ABinFilePath = "" Or IsNothing(ABinFilePath) Then
                Return VB_ARGU_INVALID
            End If

            If Init_state = False Then
                Return VB_STATE_INVALID
            End If

            ' The mutex stays held across all uploads and retry sleeps, so a concurrent AutoLogin
            ' waits for the whole run to finish.
            mut.WaitOne()
            bMutex = True

            Separators = {vbCrLf, vbLf}

            ' The password is decrypted once and reused for every upload attempt.
            DecryptPwd = GetPassword(UserSecurePwd)
            If bDecrypt Then
                Dim AESAlgo As CryptoLib.AESAlgorithm = New CryptoLib.AESAlgorithm
                DecryptPwd = AESAlgo.Decrypt(DecryptPwd)
            End If

            Tokens = UserID.Split(Separators, StringSplitOptions.None)
            UID = Tokens(0)

            Tokens = DecryptPwd.Split(Separators, StringSplitOptions.None)
            UserPwd = Tokens(0)

            Tokens = PC_UserId.Split(Separators, StringSplitOptions.None)
            PC_UserId = Tokens(0)

            Tokens = PC_IP.Split(Separators, StringSplitOptions.None)
            PC_IP = Tokens(0)

            Tokens = PC_Mac_Addr.Split(Separators, StringSplitOptions.None)
            PC_Mac_Addr = Tokens(0)

            Tokens = Email.Split(Separators, StringSplitOptions.None)
            Email = Tokens(0)

            Tokens = ABinFilePath.Split(Separators, StringSplitOptions.None)
            ABinFilePath = Tokens(0)

            ' Nothing compares equal to "" here, so a Nothing B or C path skips that image.
            If BBinFilePath <> "" Then
                Tokens = BBinFilePath.Split(Separators, StringSplitOptions.None)
                BBinFilePath = Tokens(0)
            End If

            If CBinFilePath <> "" Then
                Tokens = CBinFilePath.Split(Separators, StringSplitOptions.None)
                CBinFilePath = Tokens(0)
            End If

            Dim ret As Integer = 0
            retry = 0

            ' With ten checksum failures in a row, image A sleeps after each failure, including
            ' the last: 10 × 6 s = 60 s. Then the loop ends with retry = 11.
            If ABinFilePath <> "" Then
                retry = 1
                Do
                    ret = SendFileToCodeSign(ExeVersion, UID, UserPwd, PC_UserId, PC_IP, PC_Mac_Addr, Location_Id, ABinFilePath, Email)

                    ' Only the server-side and host-side checksum mismatches are retried, and each
                    ' attempt re-reads and re-uploads the file.
                    If ret = VB_SERVER_CMP_CHECKSUM_FAILED Or ret = VB_HOST_CMP_CHECKSUM_FAILED Then
                        Console.WriteLine("Compare Checksum Fail, Retry...")
                        Thread.Sleep(6000)
                    ElseIf  ret = VB_SUCCESS Then
                        Exit Do
                    Else
                        Return ret
                    End If
                    retry = retry + 1
                Loop While retry <= MAX_RETRY
                ' Reached only after every attempt failed its checksum. An image that succeeds on
                ' its last attempt exits through Exit Do with ret = VB_SUCCESS.
                If retry = (MAX_RETRY + 1) And ret <> VB_SUCCESS Then
                    Return ret
                End If
            End If

            If BBinFilePath <> "" Then

                retry = 1

                Do
                    ret = SendFileToCodeSign(ExeVersion, UID, UserPwd, PC_UserId, PC_IP, PC_Mac_Addr, Location_Id, BBinFilePath, Email)

                    If ret = VB_SERVER_CMP_CHECKSUM_FAILED Or ret = VB_HOST_CMP_CHECKSUM_FAILED Then

                        ' Unlike image A, images B and C return at the tenth failure without a
                        ' final sleep, so they wait 9 × 6 s = 54 s in total.
                        If retry = MAX_RETRY Then
                            Return ret
                        Else
                            Console.WriteLine("Compare Checksum Fail, Retry...")
                            Thread.Sleep(6000)
                        End If
                    ElseIf  ret = VB_SUCCESS Then
                        Exit Do
                    Else
                        Return ret
                    End If


                    retry = retry + 1
                Loop While retry <= MAX_RETRY

                ' Kept for symmetry with image A. For B and C, the return inside the loop already
                ' handles the last failure.
                If retry = (MAX_RETRY + 1) And ret <> VB_SUCCESS Then
                    Return ret
                End If
            End If

            If CBinFilePath <> "" Then


                retry = 1
                Do
                    ret = SendFileToCodeSign(ExeVersion, UID, UserPwd, PC_UserId, PC_IP, PC_Mac_Addr, Location_Id, CBinFilePath, Email)

                    If ret = VB_SERVER_CMP_CHECKSUM_FAILED Or ret = VB_HOST_CMP_CHECKSUM_FAILED Then

                        If retry = MAX_RETRY Then
                            Return ret
                        Else
                            Console.WriteLine("Compare Checksum Fail, Retry...")
                            Thread.Sleep(6000)
                        End If

                    ElseIf  ret = VB_SUCCESS Then
                        Exit Do
                    Else
                        Return ret
                    End If

                    retry = retry + 1
                Loop While retry <= MAX_RETRY

                ' As with B, a tenth checksum failure has already returned inside the loop.
                If retry = (MAX_RETRY + 1) And ret <> VB_SUCCESS Then
                    Return ret
                End If
            End If


        Catch e As Exception
            ' Covers exceptions from file access, short images and decryption,
            ' all reported as one code.
            Return VB_RUN_EXCEPTION_FAILED
        Finally
            If Not IsNothing(mut) Then
                If bMutex = True Then
                    mut.ReleaseMutex()
                End If
            End If
        End Try

        Return VB_SUCCESS

    End Function

    Public Sub New()

    End Sub


    ''' <summary>
    ''' Reads a password from the console without echoing it, showing "*" for each character, until
    ''' Enter is pressed. Returns it as a read-only SecureString.
    ''' </summary>
    Public Function ReadPassword() As SecureString
        Dim keyInfo As ConsoleKeyInfo
        Dim password As New SecureString()

        While True
            keyInfo = Console.ReadKey(True)
            If keyInfo.Key = ConsoleKey.Enter Then
                Exit While
            End If
            ' KeyChar for Backspace is the backspace character, so writing backspace, space,
            ' backspace removes the last "*" from the screen.
            If keyInfo.Key = ConsoleKey.Backspace Then
                If password.Length > 0 Then
                    password.RemoveAt(password.Length - 1)
                    ' erase the last * as well
                    Console.Write(keyInfo.KeyChar)
                    Console.Write(" ")
                    Console.Write(keyInfo.KeyChar)
                End If
            Else
                ' Every key other than Enter and Backspace is appended as its KeyChar.
                password.AppendChar(keyInfo.KeyChar)
                Console.Write("*")
            End If
        End While
        ' Made read-only so later code cannot change the entered password.
        password.MakeReadOnly()
        Return password
    End Function

    ''' <summary>
    ''' Writes the password to the console in plain text.
    ''' </summary>
    Public Sub PrintPassword(ByVal password As SecureString)
        Dim passwordBSTR As IntPtr = Marshal.SecureStringToBSTR(password)
        Try
            Dim passwordStr As String = Marshal.PtrToStringBSTR(passwordBSTR)
            Console.WriteLine(passwordStr)
        Finally
            ' Zeroes and frees the unmanaged BSTR copy. The managed string created from it is not
            ' cleared.
            Marshal.ZeroFreeBSTR(passwordBSTR)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the SecureString's contents as an ordinary managed string. AutoLogin and
    ''' AutoCodeSign use it for the form data and for optional AES decryption.
    ''' </summary>
    Public Function GetPassword(ByVal password As SecureString)

        Dim passwordStr As String
        Dim passwordBSTR As IntPtr = Marshal.SecureStringToBSTR(password)
        Try
            passwordStr = Marshal.PtrToStringBSTR(passwordBSTR)
            Return passwordStr
        Finally
            Marshal.ZeroFreeBSTR(passwordBSTR)

        End Try
    End Function

    ''' <summary>
    ''' Copies the characters one by one into a new SecureString, which is left writable. A Nothing
    ''' argument throws when its Length is read.
    ''' </summary>
    Public Function GetSecureStringObject(ByVal password As String) As SecureString
        Dim secureStr As New SecureString()

        For i As Integer = 0 To password.Length - 1
            Call secureStr.AppendChar(password(i))
        Next
        Return secureStr
    End Function

End Class
End Namespace
