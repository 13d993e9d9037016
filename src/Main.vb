' Launches ChangeSQLServer.exe from the application's startup folder and asks Windows to elevate
' it unless the detected OS name is exactly "WindowsXP". GetOSVersionName builds that name from
' three sources. System.Environment.OSVersion gives the platform and the 5.x/6.x numbers. The
' kernel32 GetVersionEx call gives the product type and suite mask. The WMI Win32_OperatingSystem
' class gives the major version 10. Any exception raised while detecting the OS or starting the
' process lands in main's Catch and is shown as a warning message box, and the tool is then not
' started.
Option Explicit On

Imports System.Windows.Forms

Module Main

    'OSVERSIONINFOEX
    Private Structure OSVERSIONINFOEX
        Dim dwOSVersionInfoSize As Integer
        Dim dwMajorVersion As Integer
        Dim dwMinorVersion As Integer
        Dim dwBuildNumber As Integer
        Dim dwPlatformId As Integer
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=128)> _
        Dim szCSDVersion As String
        Dim wServicePackMajor As Short
        Dim wServicePackMinor As Short
        Dim wSuiteMask As Short
        Dim wProductType As Byte
        Dim wReserved As Byte
    End Structure

    'SYSTEM_INFO
    Private Structure SYSTEM_INFO
        Dim wProcessorArchitecture As Long
        Dim wReserved As Long
        Dim dwPageSize As Long
        Dim lpMinimumApplicationAddress As Long
        Dim lpMaximumApplicationAddress As Long
        Dim dwActiveProcessorMask As Long
        Dim dwNumberOfProcessors As Long
        Dim dwProcessorType As Long
        Dim dwAllocationGranularity As Long
        Dim dwReserved As Long
    End Structure

    'OSVERSIONINFOEX / OSVERSIONINFO のサイズ
    Private Const OSVERSIONINFOEX_SIZE As Short = 156
    Private Const OSVERSIONINFO_SIZE As Short = 148

    'プラットフォームID
    Private Const VER_PLATFORM_WIN32s As Byte = 0 'Win32s
    Private Const VER_PLATFORM_WIN32_WINDOWS As Byte = 1 'Windows 95
    Private Const VER_PLATFORM_WIN32_NT As Byte = 2 'WindowsNT

    'OSVERSIONINFOEX.wProductType(Windowsバージョン判定に使う)
    Private Const VER_NT_WORKSTATION As Short = &H1
    Private Const VER_NT_DOMAIN_CONTROLLER As Short = &H2
    Private Const VER_NT_SERVER As Short = &H3

    'OSVERSIONINFOEX.wSuiteMask(Windowsエディション判定に使う)
    Private Const VER_SUITE_SMALLBUSINESS As Short = &H1
    Private Const VER_SUITE_ENTERPRISE As Short = &H2
    Private Const VER_SUITE_TERMINAL As Short = &H10
    Private Const VER_SUITE_DATACENTER As Short = &H80
    Private Const VER_SUITE_SINGLEUSERTS As Short = &H100
    Private Const VER_SUITE_PERSONAL As Short = &H200
    Private Const VER_SUITE_BLADE As Short = &H400
    Private Const VER_SUITE_STORAGE_SERVER As Short = &H2000
    Private Const VER_SUITE_WH_SERVER As Integer = &H8000

    ''' <summary>
    ''' Index passed to GetSystemMetrics for the 2003 R2 check in the 5.2 branch.
    ''' </summary>
    Private Const SM_SERVERR2 As Short = 89

    '取得失敗時
    Private Const ERR As String = "取得失敗"

    'OSVERSIONINFOEX取得用API
    Private Declare Function GetVersionEx Lib "kernel32" Alias "GetVersionExA" (ByRef o As OSVERSIONINFOEX) As Integer
    'System_Info取得用API
    Private Declare Function GetSystemInfo Lib "kernel32" (ByRef o As SYSTEM_INFO) As Integer
    'SystemMetrics取得用API
    Private Declare Function GetSystemMetrics Lib "user32" (ByVal nIndex As Integer) As Integer

    ''' <summary>
    ''' Entry point; it returns right after Process.Start and does not wait for the launched tool.
    ''' </summary>
    Public Sub main()
        Try
            Dim OS As String = GetOSVersionName()
            ' 起動情報オブジェクトを作成
            Dim startInfo As New System.Diagnostics.ProcessStartInfo()
            ' 起動するファイルのパスを指定する
            startInfo.FileName = Application.StartupPath & "\ChangeSQLServer.exe"
            ' アプリケーションを起動する
            startInfo.WindowStyle = ProcessWindowStyle.Normal
            ' アプリケーションを管理者権限で実行する
            startInfo.UseShellExecute = True
            ' Only the exact string "WindowsXP" skips the RunAs verb; every other result,
            ' including "不明" and the server names, requests elevation, which works only because
            ' UseShellExecute is True.
            If OS <> "WindowsXP" Then
                startInfo.Verb = "RunAs"
            End If
            ' アプリケーションを起動
            System.Diagnostics.Process.Start(startInfo)
            Return
        Catch ex As Exception
            Dim message As String = "移行ツールの起動に失敗しました。" & vbCrLf & "【エラー内容】" & vbCrLf & ex.Message
            MessageBox.Show(message, "移行ツール起動エラー", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try

    End Sub

    ''' <summary>
    ''' OSのバージョンを返す関数
    ''' </summary>
    Public Function GetOSVersionName() As String
        ' Stays "不明" when no branch below matches, e.g. NT 6.4 or 4.x, or minor versions above 2
        ' under 5.
        Dim OSName As String = "不明" 'OS名格納バッファ
        Dim osInfo As System.OperatingSystem = System.Environment.OSVersion
        Dim os As New OSVERSIONINFOEX()
        ' The size field must be set before the call so the API knows which structure layout it is
        ' filling.
        os.dwOSVersionInfoSize = OSVERSIONINFOEX_SIZE 'OSVERSIONINFOEXバージョンの設定
        ' A zero return means the call failed; the retry with 148 fills only the base fields,
        ' leaving wProductType at 0, so later workstation checks pick the server names.
        If GetVersionEx(os) = 0 Then
            os.dwOSVersionInfoSize = OSVERSIONINFO_SIZE 'OSVERSIONINFO形式の場合は148を設定
            GetVersionEx(os)
        End If

        Dim Si As SYSTEM_INFO 'System_Info
        GetSystemInfo(Si)

        Dim OsW = New System.Management.ManagementClass("Win32_OperatingSystem")
        Dim OsWInsts = OsW.GetInstances()
        Dim WmiVer As String = ""
        Dim WmiCap As String = ""
        ' If several instances come back, the last one's values are kept.
        For Each OsWInst As System.Management.ManagementObject In OsWInsts
            WmiVer = OsWInst("Version")
            WmiCap = OsWInst("Caption")
        Next OsWInst

        ' A Version such as "10.0.19045" splits into "10", "0", "19045". With no WMI instance
        ' WmiVer stays empty, the split yields one element, and WmiVerList(1) throws, which main
        ' reports in its message box.
        Dim WmiVerList() As String = WmiVer.Split(".")
        Dim WmiVerMajor As String = WmiVerList(0)
        Dim WmiVerMinor As String = WmiVerList(1)

        If osInfo.Platform = PlatformID.Win32NT Then
            ' Major 10 is taken from the WMI string, while the 6 and 5 branches below read
            ' osInfo.Version instead.
            If WmiVerMajor = "10" Then
                'Windows 10'
                If os.wProductType = VER_NT_WORKSTATION Then
                    OSName = "Windows10"
                Else
                    'ServerOS
                    OSName = "WindowsServer2014"
                End If
            ElseIf osInfo.Version.Major = 6 Then
                If osInfo.Version.Minor = 0 Then
                    'Windows Vista'
                    If os.wProductType = VER_NT_WORKSTATION Then
                        OSName = "WindowsVista"
                    Else
                        'ServerOS
                        OSName = "WindowsServer2008"
                    End If

                ElseIf osInfo.Version.Minor = 1 Then
                    'Windows 7
                    If os.wProductType = VER_NT_WORKSTATION Then
                        OSName = "Windows7"
                    Else
                        'ServerOS
                        OSName = "WindowsServer2008R2"
                    End If

                ElseIf osInfo.Version.Minor = 2 Then
                    'Windows 8
                    If os.wProductType = VER_NT_WORKSTATION Then
                        OSName = "Windows8"
                    Else
                        'ServerOS
                        OSName = "WindowsServer2012"
                    End If

                ElseIf osInfo.Version.Minor = 3 Then
                    'Windows 8.1
                    If os.wProductType = VER_NT_WORKSTATION Then
                        OSName = "Windows8.1"
                    Else
                        'ServerOS
                        OSName = "WindowsServer2012R2"
                    End If
                End If
            ElseIf osInfo.Version.Major = 5 Then
                If osInfo.Version.Minor = 0 Then
                    'Windowsの場合 
                    'Win2000
                    OSName = "Windows2000"
                ElseIf osInfo.Version.Minor = 1 Then
                    OSName = "WindowsXP"
                ElseIf osInfo.Version.Minor = 2 Then
                    '2003R2の判定 
                    If GetSystemMetrics(SM_SERVERR2) Then
                        OSName = "WindowsServer2003R2"
                    ElseIf (os.wSuiteMask And VER_SUITE_STORAGE_SERVER) > 0 Then
                        OSName = "WindowsServer2003R2"
                        'WindowsHomeServerの判定 
                    ElseIf (os.wSuiteMask And VER_SUITE_WH_SERVER) > 0 Then
                        OSName = "WindowsHomeServer"
                        'Windows x64 
                    ElseIf os.wProductType = VER_NT_WORKSTATION And System.Environment.Is64BitOperatingSystem Then
                        OSName = "WindowsXP"
                    Else
                        OSName = "WindowsServer2003"
                    End If
                End If
            End If
        ElseIf osInfo.Platform = PlatformID.Win32Windows Then
            ' Platforms other than Win32NT and Win32Windows keep "不明".
            OSName = "Win32windows"
        End If

        GetOSVersionName = OSName
        Exit Function

    End Function
End Module
