Option Strict Off
Option Explicit On

Module modEnvironment
    ' //////////////////////////////////////////////////////////////////////////////
    ' //////////////////////////////////////////////////////////////////////////////
    ' // ENVIRONMENT
    ' //////////////////////////////////////////////////////////////////////////////
    ' //////////////////////////////////////////////////////////////////////////////

    ' //////////////////////////////////////////////////////////////////////////////
    ' // Constants

    Private Const API_NULL As Integer = 0

    ' //////////////////////////////////////////////////////////////////////////////
    ' // Functions

    ' Retrieves the current process
    Private Declare Function GetCurrentProcess Lib "kernel32" () _
    As Integer

    ' Get the base name of the specified module
    Private Declare Function GetModuleBaseName Lib "psapi" Alias "GetModuleBaseNameA" ( _
    ByVal hProcess As Integer, _
    ByVal hModule As Integer, _
    ByVal BaseName As String, _
    ByVal nSize As Integer) _
    As Integer

    ' Get the full name of the specified module
    Private Declare Function GetModuleFileNameEx Lib "psapi" Alias "GetModuleFileNameExA" ( _
    ByVal hProcess As Integer, _
    ByVal hModule As Integer, _
    ByVal FileName As String, _
    ByVal nSize As Integer) _
    As Integer

    ' Gets the handle of the specifed module
    Private Declare Function GetModuleHandle Lib "kernel32" Alias "GetModuleHandleA" ( _
    ByVal lpModuleName As Integer) _
    As Integer

    ''' <summary>
    ''' These are the ANSI entry points, so names and values pass through the system code page.
    ''' </summary>
    Private Declare Function SetEnvironmentVariable Lib "kernel32" Alias "SetEnvironmentVariableA" ( _
    ByVal lpName As String, _
    ByVal lpValue As String) As Integer

    Private Declare Function GetEnvironmentVariable Lib "kernel32.dll" Alias "GetEnvironmentVariableA" ( _
    ByVal lpName As String, _
    ByVal lpBuffer As String, _
    ByVal nSize As Integer _
    ) As Integer

    Private Declare Function SHSetValue Lib "SHLWAPI.DLL" Alias "SHSetValueA" ( _
    ByVal hKey As Integer, _
    ByVal pszSubKey As String, _
    ByVal pszValue As String, _
    ByVal dwType As Integer, _
    ByRef pvData As String, _
    ByVal cbData As Integer) As Integer

    Public Const REG_SZ As Short = 1
    Public Const REG_EXPAND_SZ As Short = 2

    Private Declare Function GetTempFileName Lib "kernel32" Alias "GetTempFileNameA" ( _
    ByVal lpszPath As String, _
    ByVal lpPrefixString As String, _
    ByVal wUnique As Integer, _
    ByVal lpTempFileName As String _
    ) As Integer

    Private Declare Function GetTempPath Lib "kernel32" Alias "GetTempPathA" ( _
    ByVal nBufferLength As Integer, _
    ByVal lpBuffer As String _
    ) As Integer

    Private Declare Function SendMessageTimeout Lib "user32" Alias "SendMessageTimeoutA" ( _
    ByVal hwnd As Integer, _
    ByVal msg As Integer, _
    ByVal wParam As Integer, _
    ByVal lParam As String, _
    ByVal fuFlags As Integer, _
    ByVal uTimeout As Integer, _
    ByRef lpdwResult As Integer _
    ) As Integer

    ' //////////////////////////////////////////////////////////////////////////////
    ' // Constants

    Public Const HWND_BROADCAST As Integer = &HFFFF&
    Public Const WM_WININICHANGE As Integer = &H1A
    Public Const HKEY_CURRENT_USER As Integer = &H80000001
    Public Const SHREGSET_FORCE_HKCU As Integer = &H1
    Public Const SMTO_ABORTIFHUNG As Integer = 2

    ' //////////////////////////////////////////////////////////////////////////////
    ' // Functions

    Function GetTempFile(Optional ByRef Prefix As String = "") As String
        ' GetTempFileName uses at most the first three characters of Prefix, and a wUnique of 0
        ' makes it pick a unique name and create the empty file on disk.
        Dim RetVal As String
        Dim TempFile As String
        Dim tmpdir As String

        ' 260 characters matches the classic Windows path limit for both buffers below.
        tmpdir = Space(260)

        ' Get the file path for the temporary files
        Call GetTempPath(Len(tmpdir), tmpdir)

        ' Retain only the string
        tmpdir = Left(tmpdir, InStr(tmpdir & vbNullChar, vbNullChar) - 1)

        ' Preallocate space in the buffer to hold the temporary file name
        TempFile = Space(260)

        ' Get the temporary file name
        Call GetTempFileName(tmpdir, Prefix, 0, TempFile)

        ' Retain only the string
        RetVal = Left(TempFile, InStr(TempFile & vbNullChar, vbNullChar) - 1)

        ' Return the value
        GetTempFile = RetVal
    End Function

    ''' <summary>
    ''' Unlike GetTempFile, this uses the returned length directly instead of searching for the
    ''' first null.
    ''' </summary>
    Function GetTempDir() As String
        ' Someplace to hold the result
        Dim TempDirectory As New String(vbNullChar, 260)

        ' Load the API return which would be the temp dir
        Dim n As Integer = GetTempPath(260, TempDirectory)

        ' Zero means failure; Err.LastDllError carries the Win32 error code, which becomes the
        ' raised error number.
        If n = 0 Then
            Err.Raise(Err.LastDllError)
        End If

        ' Return the actual value (Trimmed of null)
        Return Left(TempDirectory, n)
    End Function

    ''' <summary>
    ''' With Option Strict Off the Object arguments are converted to String when the call is made.
    ''' </summary>
    Sub SetEnvironmentVar(ByRef EnvName As Object, ByRef EnvValue As Object)
        Call SetEnvironmentVariable(EnvName, EnvValue)
    End Sub

    Function GetEnvironmentVar(ByRef EnvName As Object) As String
        Dim RetVal As String
        Dim lngResult As Integer
        Dim strTemp As String

        ' Allocate space for the string.
        strTemp = Space(256)

        ' On success this is the value's length without the terminating null; when 256 is too
        ' small it is the size needed including that null.
        lngResult = GetEnvironmentVariable(EnvName, strTemp, Len(strTemp))

        ' The buffer was too small; allocate the required size and read again.
        If lngResult > Len(strTemp) Then
            ' The buffer is sized exactly to the reported need, so a 300-character value first
            ' returns 301 and the second read returns 300.
            strTemp = Space(lngResult)
            lngResult = GetEnvironmentVariable(EnvName, strTemp, Len(strTemp))
        End If

        ' A missing variable leaves RetVal unset, so the function returns Nothing rather than a
        ' filled string.
        If lngResult = 0 Then
            ' The specified environment variable was not found in the environment block. 
        Else
            ' Strip-off extra characters, like annoying returns.
            strTemp = Left(strTemp, lngResult)

            ' Assign the return value
            RetVal = strTemp
        End If

        ' Send the return
        GetEnvironmentVar = RetVal
    End Function

    ''' <summary>
    ''' Passing API_NULL to GetModuleHandle selects the process's own executable module; a zero
    ''' length from the API yields an empty string.
    ''' </summary>
    Function ExeBaseName() As String
        Dim RetVal As String

        Dim hProcess As Integer
        Dim hModule As Integer
        Dim lngLen As Integer
        Dim strBaseName As String

        ' Preallocate the space for the retrieved string.
        strBaseName = Space(256)

        ' GetCurrentProcess retrieves the a handle to the current process.
        hProcess = GetCurrentProcess()

        ' GetModuleHandle retrieves a handle to the executable .
        hModule = GetModuleHandle(API_NULL)

        ' GetModuleBaseName retrieves the specified module's base name. The handles
        ' are passed to the API. The function returns either the length of
        ' the string or zero for failure.
        lngLen = GetModuleBaseName(hProcess, hModule, strBaseName, 256)

        ' Strip out the excess characters, otherwise the return would have both the
        ' actual value returned and the extra characters in the given string.
        strBaseName = Left(strBaseName, lngLen)

        ' The executable name
        RetVal = strBaseName

        ' Send the return
        ExeBaseName = RetVal
    End Function

    ''' <summary>
    ''' The 256 passed to the API must match the buffer allocated here, or the API could write past
    ''' the string.
    ''' </summary>
    Function ExeFullName() As String
        Dim RetVal As String

        Dim hProcess As Integer
        Dim hModule As Integer
        Dim lngLen As Integer
        Dim strFullName As String

        ' Preallocate the space for the retrieved string.
        strFullName = Space(256)

        ' GetCurrentProcess retrieves the a handle to the current process.
        hProcess = GetCurrentProcess()

        ' GetModuleHandle retrieves a handle to the executable.
        hModule = GetModuleHandle(API_NULL)

        ' GetModuleFileNameEx retrieves the full path to a specified
        ' executable. The handles are passed to the API. The function
        ' returns either the length of the string or zero for failure.
        lngLen = GetModuleFileNameEx(hProcess, hModule, strFullName, 256)

        ' Strip out the excess characters, otherwise the return would have both the
        ' actual value returned and the extra characters in the given string.
        strFullName = Left(strFullName, lngLen)

        ' The executable full name
        RetVal = strFullName

        ' Send the return
        ExeFullName = RetVal
    End Function

    ''' <summary>
    ''' The full name minus a backslash and the base name gives the folder, for example
    ''' "C:\Apps\Tool.exe" less "\Tool.exe" gives "C:\Apps", without a trailing backslash.
    ''' </summary>
    Function ExePath() As String
        Dim RetVal As String

        ' Make sure we wipe out the base name first
        RetVal = Replace(ExeFullName, "\" & ExeBaseName, "")

        ' Send the return
        ExePath = RetVal
    End Function
End Module
