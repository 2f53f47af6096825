' Command-line entry point that signs one to three binary files through the CodeSign client. Main
' first collects the user name, a MAC address and the PC's site, which GetLocalIP finds by
' classifying IPv4 addresses with IsPrivateIP. The site and the account argument then select the
' signing host and, for some recognized accounts, a built-in password with a fixed-account flag. A
' configured server setting overrides the host. After the file arguments are checked, Init and
' AutoCodeSign run in a loop, and every return after Init is preceded by Destroy; the exit code is
' a CodeSign result code.
Imports System.Net
Imports System.Net.Sockets
Imports System.IO
Imports System.Security
Imports System.Security.Cryptography
Imports CodeSignTest.CodeSignLib
Imports CodeSignTest.CryptoLib

Module Module1

    ''' <summary>
    ''' Site codes produced by IsPrivateIP: OTHERS means the first octet is none of 192, 172 or 10,
    ''' and the other values mean a matched internal prefix.
    ''' </summary>
    Public Enum Location
        ZHUNAN = 1
        TESTLAB_2F_5F = 2
        TAIPEI = 3
        HF_MID = 4
        HF = 5
        ZHUBEI = 6
        OTHERS = 99
    End Enum

    Function Main() As Integer

        Dim CommandArgs() As String
        Dim AFile As String
        Dim BFile As String
        Dim CFile As String

        Dim AESObj As AESAlgorithm
        Dim SecStr As SecureString
        Dim LocalIP As String
        Dim LocalIPLoc As Integer
        Dim rspValue As Integer
        Dim LocalMacAddr As String

        Dim sVersion As String = "1.0.0.10.02"
        Dim host As String = ""
        Dim port As String = "8443"
        Dim Timeout As String = "600"
        Dim email As String = "codesign.owner@example.com"

        Dim account As String = ""
        Dim accountPw As String = ""
        Dim userAccount As String = ""
        Dim bAccountFixed As Boolean = False
        Dim codeSignTool As New CodeSign 'declare obj & memory allocate

        userAccount = GetUserName()
        LocalIP = ""
        LocalIPLoc = 0
        rspValue = GetLocalIP(LocalIP, LocalIPLoc)
        ' Any positive value is taken as a site code, so GetLocalIP's failure codes are expected
        ' to be zero or negative.
        If rspValue <= 0 Then
            Return rspValue
        End If
        LocalMacAddr = GetMacAddress()

        CommandArgs = Environment.GetCommandLineArgs()
        ' Element 0 is the program path, so four elements means user id, password and the A file;
        ' the B and C files are optional.
        If (CommandArgs.Length < 4) Then
            Console.WriteLine("Command Argument is invalid.")
            Console.WriteLine("CodeSign用法: ")
            Console.WriteLine("")
            Console.WriteLine("CodeSign ""User Id"" ""User Password"" ""A Bin檔案絕對路徑"" <""B Bin檔案絕對路徑""> <""C Bin檔案絕對路徑"">")
            Return CodeSign.VB_ARGU_INVALID
        End If

        account = CommandArgs(1)
        accountPw = CommandArgs(2)
        AESObj = New AESAlgorithm()

        ' The ZHUNAN, test lab, TAIPEI and OTHERS sites share one host and account list, and HF
        ' and HF_MID share another.
        If LocalIPLoc = Location.ZHUNAN Or LocalIPLoc = Location.TAIPEI Or LocalIPLoc = Location.TESTLAB_2F_5F Or LocalIPLoc = Location.OTHERS Then
            ' A token with an empty password is decrypted and must equal one expected account
            ' name. It is then swapped for a built-in account and password, with bAccountFixed
            ' set.
            If account = "YOUR_ENCRYPTED_TOKEN" And accountPw = "" Then
                account = AESObj.Decrypt(account)
                If account <> "norronia8299_HF" Then
                    Console.WriteLine("Token is invalid.")
                    Return CodeSign.VB_TOKEN_INVALID
                End If

                If (account = "norronia8299_HF") And accountPw = "" Then
                    host = "192.168.1.129"
                    account = "FFU_Tool"
                    accountPw = "YOUR_FFU_TOOL_PASSWORD"
                    bAccountFixed = True
                End If
            ElseIf account = "ProjectRobot" Then
                host = "192.168.1.129"
                accountPw = "YOUR_PROJECT_ROBOT_PASSWORD"
                bAccountFixed = True
            ElseIf account = "FFU_5008" And accountPw = "" Then
                host = "192.168.1.129"
                accountPw = "YOUR_FFU_50XX_PASSWORD"
                bAccountFixed = True
            ElseIf account = "FFU_5012" And accountPw = "" Then
                host = "192.168.1.129"
                accountPw = "YOUR_FFU_50XX_PASSWORD"
                bAccountFixed = True
            Else
                host = "192.168.1.129"
                bAccountFixed = False
            End If
        ElseIf LocalIPLoc = Location.HF Or LocalIPLoc = Location.HF_MID Then
            If account = "YOUR_ENCRYPTED_TOKEN" And accountPw = "" Then
                account = AESObj.Decrypt(account)
                If account <> "norronia8299_HF" Then
                    Console.WriteLine("Token is invalid.")
                    Return CodeSign.VB_TOKEN_INVALID
                End If

                If (account = "norronia8299_HF") And accountPw = "" Then
                    host = "hf-codesign.example"
                    account = "FFU_Tool_HF"
                    accountPw = "YOUR_FFU_TOOL_HF_PASSWORD"
                    bAccountFixed = True
                End If
            ElseIf (account = "ProjectRobot_HF") And accountPw = "" Then
                host = "hf-codesign.example"
                accountPw = "YOUR_PROJECT_ROBOT_HF_PASSWORD"
                bAccountFixed = True
            Else
                host = "hf-codesign.example"
                bAccountFixed = False
            End If
        End If

        ' A non-empty CodeSignServerIP setting replaces every host chosen above.
        If My.Settings.CodeSignServerIP <> "" Then
            host = My.Settings.CodeSignServerIP
        End If

        SecStr = codeSignTool.GetSecureStringObject(accountPw)

        Timeout = "600"
        email = "codesign.owner@example.com"


        ' Optional file slots that are not given stay empty strings when passed to AutoCodeSign.
        AFile = ""
        BFile = ""
        CFile = ""

        ' Each file given is checked before any server contact, and the first missing one ends the
        ' run with VB_BIN_FILE_NOT_EXIST.
        If CommandArgs.Length >= 4 Then
            AFile = CommandArgs(3)
            If Not File.Exists(AFile) Then
                Console.WriteLine("A Bin not exist.")
                Return CodeSign.VB_BIN_FILE_NOT_EXIST
            End If
        End If

        If CommandArgs.Length >= 5 Then
            BFile = CommandArgs(4)
            If Not File.Exists(BFile) Then
                Console.WriteLine("B Bin not exist.")
                Return CodeSign.VB_BIN_FILE_NOT_EXIST
            End If
        End If

        If CommandArgs.Length >= 6 Then
            CFile = CommandArgs(5)
            If Not File.Exists(CFile) Then
                Console.WriteLine("C Bin not exist.")
                Return CodeSign.VB_BIN_FILE_NOT_EXIST
            End If
        End If
        Console.WriteLine("Version: " + sVersion)
        ' Init and AutoCodeSign repeat only while AutoCodeSign reports a session timeout; success
        ' or any other failure ends the loop. An Init failure returns at once after Destroy.
        Do While True
            rspValue = codeSignTool.Init(host, port, Timeout)

            If rspValue <> CodeSign.VB_SUCCESS Then
                Console.WriteLine("Initial Fail, ret: " & rspValue.ToString())
                codeSignTool.Destroy() 'no matter success or fail, object need to free
                Return rspValue
            End If

            Console.WriteLine("Init CodeSign Pass.")

            rspValue = codeSignTool.AutoCodeSign(sVersion, account, SecStr, bAccountFixed, userAccount, LocalIP, LocalMacAddr, email, LocalIPLoc, AFile, BFile, CFile)

            If rspValue <> CodeSign.VB_SESSION_TIMEOUT Then
                Exit Do
            End If
        Loop

        ' Destroy's own result is ignored here, and the AutoCodeSign code is returned.
        If rspValue <> CodeSign.VB_SUCCESS Then
            Console.WriteLine("AutoCodeSign Fail, ret: " + rspValue.ToString())
            codeSignTool.Destroy()
            Return rspValue
        End If

        Console.WriteLine("AutoCodeSign Pass.")


        ' On the success path, a Destroy failure becomes the exit code.
        rspValue = codeSignTool.Destroy()
        If rspValue <> CodeSign.VB_SUCCESS Then
            Console.WriteLine("Free Resource Fail, ret: " + rspValue.ToString())
            Return rspValue
        End If

        Return CodeSign.VB_SUCCESS
    End Function


    Public Function GetUserName() As String

        Dim strUserAccount As String

        strUserAccount = System.Environment.UserName

        Return strUserAccount

    End Function


    ''' <summary>
    ''' Scans the host's addresses in order and considers only IPv4 ones. The first address with a
    ''' recognized site code is written to PC_IP and LocationId and returned; otherwise the first
    ''' OTHERS address is kept as a fallback. For example, an IPv6 entry, then an OTHERS address,
    ''' then a ZHUNAN address returns 1 with the third address.
    ''' </summary>
    Public Function GetLocalIP(ByRef PC_IP As String, ByRef LocationId As Integer) As Integer

        Dim host As IPHostEntry = Dns.GetHostEntry(Dns.GetHostName)
        Dim iLocation As Integer = 0
        Dim i As Integer = 0
        Dim publicIP As String = ""


        For Each ip As IPAddress In host.AddressList

            i = i + 1

            If ip.AddressFamily = AddressFamily.InterNetwork Then

                iLocation = IsPrivateIP(ip.ToString())

                ' i counts every entry, IPv6 included, so these errors fire only for the list's
                ' last entry when no fallback is held. For example, a single OTHERS address that
                ' is last yields VB_USER_PC_IP_ADDR_INVALID, but the same address followed by an
                ' IPv6 entry returns OTHERS.
                If iLocation < 0 And i = host.AddressList.Count And publicIP = "" Then
                    Return CodeSign.VB_USER_PC_IP_ADDR_UNRECOGNIZED
                End If

                If iLocation = Location.OTHERS And i = host.AddressList.Count And publicIP = "" Then
                    Return CodeSign.VB_USER_PC_IP_ADDR_INVALID
                End If

                ' A public address is used only when no site address follows it.
                If iLocation = Location.OTHERS And publicIP = "" Then
                    publicIP = ip.ToString()
                ElseIf iLocation > 0 And iLocation <> Location.OTHERS Then
                    PC_IP = ip.ToString()
                    LocationId = iLocation
                    Return iLocation
                End If
            End If
        Next
        If publicIP <> "" Then
            PC_IP = publicIP
            LocationId = Location.OTHERS
            Return Location.OTHERS
        End If
        ' Reached when no IPv4 address exists, or when only -1 addresses appeared and none was the
        ' last entry.
        Return CodeSign.VB_USER_PC_GET_LOCAL_IP_FAIL
    End Function


    ''' <summary>
    ''' Maps a dotted IPv4 string to a site code from its first two octets. It returns -1 when the
    ''' first octet is 192, 172 or 10 but the second octet is not one listed for it.
    ''' </summary>
    Public Function IsPrivateIP(ByVal CheckIP As String) As Integer

        Dim firstOctet, secondOctet As Integer

        firstOctet = CInt(CheckIP.Substring(0, CheckIP.IndexOf(".")))
        secondOctet = CInt(CheckIP.Substring(CheckIP.IndexOf(".") + 1).Substring(0, CheckIP.IndexOf(".")))

        Select Case firstOctet
            Case 192
                If secondOctet = 168 Then
                    Return Location.ZHUNAN
                End If
            Case 172
                If secondOctet = 20 Or secondOctet = 21 Or secondOctet = 22 Or secondOctet = 23 Or secondOctet = 25 Or secondOctet = 26 Or secondOctet = 27 Or secondOctet = 29 Or secondOctet = 30 Then
                    Return Location.TESTLAB_2F_5F
                End If
                If secondOctet = 17 Or secondOctet = 18 Then
                    Return Location.TAIPEI
                End If
                If secondOctet = 28 Then
                    Return Location.HF_MID
                End If
            Case 10
                If secondOctet = 86 Then
                    Return Location.HF
                End If
            Case Else
                Return Location.OTHERS
        End Select

        Return -1
    End Function

    ''' <summary>
    ''' Returns the physical address of the first interface that GetAllNetworkInterfaces lists, as
    ''' hex digits with no separators.
    ''' </summary>
    Function GetMacAddress()
        Dim nics As System.Net.NetworkInformation.NetworkInterface() = System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
        Dim macStr As String = nics(0).GetPhysicalAddress().ToString()
        Return macStr
    End Function

End Module
