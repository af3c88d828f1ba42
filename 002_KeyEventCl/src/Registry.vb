' Mirrors an IP address string and a port number to the IPADDR and PORTNO values of a fixed subkey
' under HKEY_CURRENT_USER. The constructor loads both values, and each property setter writes its
' value back at once, so every assignment is also a registry write. Only GetString creates the
' subkey when it is missing; the other helpers open it with OpenSubKey and use the result
' directly, so the constructor's order, string first, matters.
Imports Microsoft.Win32

Public Class Registry
    ' レジストリキー定数
    Private Const HKEY_CLASSES_ROOT = &H80000000
    Private Const HKEY_CURRENT_USER = &H80000001
    Private Const HKEY_LOCAL_MACHINE = &H80000002

    ' レジストリキー("HKEY_CURRENT_USER\")
    Private Const REG_PATH = "Software\ELREVAN\KeyEvent"


#Region "Property"

    'レジストリ(HKEY_CURRENT_USER\Software\ELREVAN\KeyEvent)
    Private IPAddrValue As String = ""
    Private PortNoValue As Integer = 0

    Public Property IPAddr() As String
        Get
            Return IPAddrValue
        End Get
        Set(ByVal Value As String)
            IPAddrValue = Value
            SetString("IPADDR", IPAddrValue)
        End Set
    End Property

    Public Property PortNo() As Integer
        Get
            Return PortNoValue
        End Get
        Set(ByVal Value As Integer)
            PortNoValue = Value
            SetInteger("PORTNO", PortNoValue)
        End Set
    End Property
#End Region


    '新規作成(Create)
    Public Sub New()
        ' Assigning through the properties writes the loaded values straight back, so on a first
        ' run this stores an empty IPADDR and a PORTNO of 0.
        Me.IPAddr = GetString("IPADDR")
        Me.PortNo = GetInteger("PORTNO")
    End Sub

    ' サブキーの削除
    Public Sub Delete()
        ' Removes the subkey and both of its values; the fields keep their current in-memory
        ' values.
        Microsoft.Win32.Registry.CurrentUser.DeleteSubKey(REG_PATH)
    End Sub


    ' レジストリの読み込み(文字列型)
    Private Function GetString(ByVal name As String) As String
        Dim RegKey As RegistryKey
        Dim sValue As String = ""
        Dim RegPath As String

        RegPath = REG_PATH
        RegKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(RegPath)
        If RegKey Is Nothing Then
            RegKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(RegPath)
        End If
        ' A missing value comes back as Nothing and is turned into an empty string, so callers get
        ' "" rather than Nothing.
        sValue = CType(RegKey.GetValue(name), String)
        If sValue Is Nothing Then
            sValue = ""
        End If
        RegKey.Close()

        Return sValue
    End Function

    ' レジストリの書き込み (文字列型)
    Private Sub SetString(ByVal name As String, ByVal sValue As String)
        Dim RegKey As RegistryKey
        Dim RegPath As String

        RegPath = REG_PATH
        ' Passing True opens the key for writing, which SetValue needs.
        RegKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(RegPath, True)
        RegKey.SetValue(name, sValue)
        RegKey.Close()
    End Sub


    ' レジストリの読み込み(整数値型)
    Private Function GetInteger(ByVal name As String) As Integer
        Dim RegKey As RegistryKey
        Dim iValue As Integer = 0
        Dim RegPath As String

        RegPath = REG_PATH
        RegKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(RegPath)
        ' A missing value comes back as Nothing, which CType turns into 0.
        iValue = CType(RegKey.GetValue(name), Integer)
        RegKey.Close()

        Return iValue
    End Function

    ' レジストリの書き込み (整数値型)
    Private Sub SetInteger(ByVal name As String, ByVal iValue As Integer)
        Dim RegKey As RegistryKey
        Dim RegPath As String

        RegPath = REG_PATH

        RegKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(RegPath, True)
        RegKey.SetValue(name, iValue)
        RegKey.Close()
    End Sub

End Class
