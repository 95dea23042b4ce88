Option Strict Off
Option Explicit On

Imports System.Environment
Imports System.IO

Module modCommonAPI
	
	Public Declare Function GetForegroundWindow Lib "user32.dll" () As Integer
	Public Declare Function GetActiveWindow Lib "user32.dll" () As Integer
	
	''' <summary>
	''' Mirrors the shell BROWSEINFO layout and is passed ByRef to SHBrowseForFolder, so the field
	''' order must stay as it is.
	''' </summary>
	Public Structure BrowseInfo
		Dim hOwner As Integer
		Dim pIDLRoot As Integer
		Dim pszDisplayName As String
		Dim lpszTitle As String
		Dim ulFlags As Integer
		Dim lpfn As Integer
		Dim lParam As Integer
		Dim iImage As Integer
	End Structure
	Public Declare Function LocalAlloc Lib "kernel32" (ByVal uFlags As Integer, ByVal uBytes As Integer) As Integer
	Public Declare Function LocalFree Lib "kernel32" (ByVal hMem As Integer) As Integer
	Public Declare Function lstrcpyA Lib "kernel32" (ByRef lpString1 As Object, ByRef lpString2 As Object) As Integer
	Public Declare Function lstrlenA Lib "kernel32" (ByRef lpString As Object) As Integer
	
	Public Const MAX_PATH As Integer = 260
    Private Const NOERROR As Integer = 0
	
	'Browse for folder constants
    Private Const BIF_RETURNONLYFSDIRS As Integer = &H1
    Private Const BIF_DONTGOBELOWDOMAIN As Integer = &H2
    Private Const BIF_STATUSTEXT As Integer = &H4
    Private Const BIF_RETURNFSANCESTORS As Integer = &H8
    Private Const BIF_EDITBOX As Integer = &H10
    Private Const BIF_VALIDATE As Integer = &H20 ' insist on valid result (or INULL button)
    Private Const BIF_NEWDIALOGSTYLE As Integer = &H40 ' Use the new dialog layout with the ability to Or New Folder button
    ''' <summary>
    ''' Combines the new dialog style with the edit box: &amp;H40 Or &amp;H10 = &amp;H50.
    ''' </summary>
    Private Const BIF_USENEWUI As Integer = (BIF_NEWDIALOGSTYLE Or BIF_EDITBOX)
    Private Const BIF_BROWSEINCLUDEURLS As Integer = &H80 ' Allow URLs to be displayed Or entered. (Requires BIF_USENEWUI)
    Private Const BIF_UAHINT As Integer = &H100
    Private Const BIF_NONEWFOLDERBUTTON As Integer = &H200
    Private Const BIF_BROWSEFORCOMPUTER As Integer = &H1000
    Private Const BIF_BROWSEFORPRINTER As Integer = &H2000
    Private Const BIF_BROWSEINCLUDEFILES As Integer = &H4000
    Private Const BIF_SHAREABLE As Integer = &H8000
	Private Const CSIDL_PRINTERS As Integer = &H4
	Private Const CSIDL_NETWORK As Integer = &H12
	
	Public Enum FileAttributes As Integer
		ArchiveAttribute = &H20 '/* file is an archive file */
		DirectoryAttribute = &H10 '/* directory */
		HiddenAttribute = &H2 '/* hidden file */
		NormalAttribute = &H80 '/* normal file */
		ReadOnlyAttribute = &H1 '/* read only file */
		SystemAttribute = &H4 '/* system file */
		TemporaryAttribute = &H100 '/* temporary file */
		INVALID_HANDLE_VALUE = &HFFFFFFFF
	End Enum
	Public Enum FilePermission As Integer
		None = 0 '// The file can not be accessed by the application.
		ReadPermission = 1 '// The file can only be read by the application.
		WritePermission = 2 '// The file can only be written to by the application.
		ChangePermission = 3 '// Not only can the file be read from or written to, but also the file attributes can be changed.
		DeletePermission = 4 '// The file can be deleted by the application.
	End Enum

	''' <summary>
	''' Judges access from the file attributes alone, without reading any security descriptor. Read
	''' is granted whenever the attributes can be read. Write and change are granted only when the
	''' read-only bit is clear.
	''' </summary>
	Public Function HavePermission(ByVal path As String, ByVal requestedPermission As FilePermission) As Boolean
		Dim result As Boolean = False

		'// Grab the attributes of the file or directory so that we can use them to perform our consistency tests
		Dim attributes As FileAttributes = GetFileAttributes(path)
		Dim isReadOnly As Boolean = (attributes And FileAttributes.ReadOnlyAttribute) = FileAttributes.ReadOnlyAttribute
		' The mask has every bit set, so this holds only when GetFileAttributes returned exactly
		' its failure value, never for a real attribute combination.
		Dim errorOccurred As Boolean = (attributes And FileAttributes.INVALID_HANDLE_VALUE) = FileAttributes.INVALID_HANDLE_VALUE

		'// If an error occurred, then the file/directory does not exist or has security settings that do not allow access to it.
		If errorOccurred Then Return False

		' None and DeletePermission have no case, so they always return False.
		Select Case requestedPermission
			Case FilePermission.ReadPermission
				result = True

			Case FilePermission.WritePermission, FilePermission.ChangePermission
				result = Not isReadOnly

		End Select
		Return result

	End Function
	
	''' <summary>
	''' This is the ANSI entry point, so the path is converted to the system code page before the
	''' call.
	''' </summary>
	Private Declare Function GetFileAttributes Lib "kernel32" Alias "GetFileAttributesA" (ByVal lpFileName As String) As Integer
	
	Public Structure OSVERSIONINFO
		Dim dwOSVersionInfoSize As Integer
		Dim dwMajorVersion As Integer
		Dim dwMinorVersion As Integer
		Dim dwBuildNumber As Integer
		Dim dwPlatformId As Integer
		''' <summary>
		''' The fixed 128-character array keeps the structure at its native size.
		''' dwOSVersionInfoSize must hold that size before GetVersionEx is called.
		''' </summary>
		<VBFixedString(128),System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=128)> Dim szCSDVersion() As Char
	End Structure
	
	Public Const VER_PLATFORM_WIN32_NT As Short = 2
	Declare Function GetVersionEx Lib "kernel32" Alias "GetVersionExA" (ByRef lpVersionInformation As OSVERSIONINFO) As Integer
	
    Public Const SW_HIDE As Integer = 0
    Public Const SW_SHOWNORMAL As Integer = 1
    Public Const SW_SHOWMAXIMIZED As Integer = 3
    Public Const SW_SHOWMINIMIZED As Integer = 2
    Public Declare Function GetLogicalDriveStrings Lib "kernel32" Alias "GetLogicalDriveStringsA" (ByVal nBufferLength As Integer, ByVal lpBuffer As String) As Integer
	
    Public Declare Function ShellExecute Lib "shell32.dll" Alias "ShellExecuteA" (ByVal hwnd As Integer, ByVal lpOperation As String, ByVal lpFile As String, ByVal lpParameters As String, ByVal lpDirectory As String, ByVal nShowCmd As Integer) As Integer
	Private Declare Function lstrlenW Lib "kernel32" (ByVal lpString As Integer) As Integer
	Public Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hwnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByRef lParam As Object) As Integer
    Public Declare Sub CopyMemory Lib "kernel32" Alias "RtlMoveMemory" (ByRef pDest As Object, ByRef pSource As Object, ByVal dwLength As Integer)
	Declare Function SHBrowseForFolder Lib "shell32" Alias "SHBrowseForFolderA" (ByRef lpBrowseInfo As BrowseInfo) As Integer
	Declare Function SHGetPathFromIDList Lib "shell32" Alias "SHGetPathFromIDListA" (ByVal pidl As Integer, ByVal pszPath As String) As Integer
    Declare Function SHSimpleIDListFromPath Lib "shell32" Alias "#162" (ByVal szPath As String) As Integer
	Public Declare Sub CoTaskMemFree Lib "ole32" Alias "CoTaskMemFree" (ByVal pv As Integer)
    Private Declare Sub CoCreateGuid Lib "ole32.dll" (ByRef pguid As Guid)
    Private Declare Function StringFromGUID2 Lib "ole32.dll" (ByVal rguid As Integer, ByVal lpsz As Integer, ByVal cchMax As Integer) As Integer

    Private Structure Guid
        Dim Data1 As Integer
        Dim Data2 As Short
        Dim Data3 As Short
        ''' <summary>
        ''' An upper bound of 7 gives 8 bytes, so 4 + 2 + 2 + 8 = 16 bytes, the size of a GUID.
        ''' </summary>
        <VBFixedArray(7)> Dim Data4() As Byte
        Public Sub Initialize()
            ReDim Data4(7)
        End Sub
    End Structure
	
	Public Structure SHTEMID
		Dim cb As Integer
		Dim abID As Byte
	End Structure
	
	Public Structure ITEMIDLIST
		Dim mkid As SHTEMID
	End Structure
	
	Declare Function SHGetSpecialFolderLocation Lib "shell32.dll" (ByVal hWndOwner As Integer, ByVal nFolder As Integer, ByRef pidl As ITEMIDLIST) As Integer
	
	'Browse for folder API
	Public Const BFFM_INITIALIZED As Short = 1
	Public Const BFFM_SETSTATUSTEXTA As Integer = WM_USER + 100
    Public Const BFFM_SETSTATUSTEXTW As Integer = WM_USER + 104
	Public Const BFFM_ENABLEOK As Integer = WM_USER + 101
	Public Const BFFM_SETSELECTIONA As Integer = WM_USER + 102
    Public Const BFFM_SETSELECTIONW As Integer = WM_USER + 103
	''' <summary>
	''' VB constants may refer to ones declared later, so the sums above still hold, for example
	''' &amp;H400 + 100 = 1124.
	''' </summary>
	Public Const WM_USER As Integer = &H400
	Public Const CSIDL_PERSONAL As Integer = &H5
	Public Const CSIDL_LOCAL_APPDATA As Integer = &H28
	Public Const LMEM_FIXED As Integer = 0
	Public Const LMEM_ZEROINIT As Integer = &H40
	Public Const LPTR As Integer = (LMEM_FIXED Or LMEM_ZEROINIT)
	Public Const CSIDL_DESKTOPDIRECTORY As Integer = &H10
	''' <summary>
	''' Returns the chosen file-system folder, or Nothing when the dialog is cancelled or the choice
	''' has no path.
	''' </summary>
	Public Function BrowseForFolder(ByVal hwnd As Integer, Optional ByVal title As String = "Select Folder", Optional ByVal startPath As String = "C:\") As String
		
		Dim udtBrowseInfo As BrowseInfo
		Dim lngDialogReturn As Integer
		
		With udtBrowseInfo
			'set hWnd of calling form
            .hOwner = hwnd
            'start from root
            .pIDLRoot = 0
			'set title
			.lpszTitle = title
			' Only file-system folders can be confirmed, so SHGetPathFromIDList has a path to give
			' back.
			.ulFlags = BIF_RETURNONLYFSDIRS
		End With
		
		' Returns a shell-allocated item list, or 0 when the user cancels.
		lngDialogReturn = SHBrowseForFolder(udtBrowseInfo)
		
		Dim strPath As String
		' The buffer must hold MAX_PATH characters because the API writes a null-terminated path
		' into it.
		strPath = Space(MAX_PATH)
		
		' Get the path from the ID
		If SHGetPathFromIDList(lngDialogReturn, strPath) Then
			Dim intNullPos As Integer
			intNullPos = InStr(strPath, vbNullChar)
			
			' Cuts at the terminator, since the rest is padding spaces. "C:\Data" followed by a
			' null keeps the first 7 characters.
			BrowseForFolder = Left(strPath, intNullPos - 1)
		End If
		' The item list comes from the task allocator, so it is released whether or not a path was
		' read.
		CoTaskMemFree(lngDialogReturn)
		
	End Function
	
	Function FARPROC(ByRef pfn As Integer) As Integer
		FARPROC = pfn
	End Function
	
	''' <summary>
	''' Returns an empty string when the special folder location cannot be resolved.
	''' </summary>
	Function GetSpecialfolder(ByRef CSIDL As Integer) As String
		Dim r As Integer
		Dim pidl As ITEMIDLIST
		
		' Get the special folder
		r = SHGetSpecialFolderLocation(100, CSIDL, pidl)
		If r = NOERROR Then
			' Create a buffer
			Dim path As String
			path = Space(512)
			' Get the path from the ID
			r = SHGetPathFromIDList(pidl.mkid.cb, path)
			GetSpecialfolder = Left(path, InStr(path, vbNullChar) - 1)
			CoTaskMemFree(pidl.mkid.cb)
		Else
			GetSpecialfolder = ""
		End If
	End Function
	
	Function GetGUID() As String
        Dim gidReference As Guid

		CoCreateGuid(gidReference)
	End Function
	
	''' <summary>
	''' Strips the braces. For "{...}" of 38 characters, start = 2 and length = 36, so Mid keeps the
	''' 36 characters inside.
	''' </summary>
	Function trimGUID() As String        
        trimGUID = GetGUID()
		Dim start As Short
		Dim length As Short
		
		start = InStr(trimGUID, "{") + 1
		length = InStr(trimGUID, "}") - 2
		If start * length Then
			' A missing "}" makes length -2 and fails this test, so the value is then returned
			' unchanged.
			If start < length Then
                trimGUID = Mid(trimGUID, start, length)
			End If
		End If

	End Function

End Module
