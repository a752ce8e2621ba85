' Wraps the Windows common dialogs from comdlg32 and shell32 so that callers get a chosen file or
' folder path back as a plain string. FileDialog fills an OPENFILENAME record with null-padded
' buffers and calls the open or save dialog, depending on a flag. It then cuts the returned path
' at its first null. BrowseFolder does the same for a folder through SHBrowseForFolder and
' SHGetPathFromIDList, and frees the item list it gets back. Both return an empty string when the
' dialog call reports no result, and the two private click handlers show FileDialog being called
' with a filter list and flags.
Option Strict Off
Option Explicit On 

Imports System.Runtime.InteropServices

Module SaveOpenFile
    ''' <summary>
    ''' Field order follows the Win32 OPENFILENAME record that the ANSI dialog functions read, so
    ''' fields must not be reordered, inserted or removed; strings travel as pointers and the
    ''' Integer fields as 32-bit handles, sizes and flags.
    ''' </summary>
    Private Structure OPENFILENAME
        Public longStructSize As Integer
        Public hwndOwner As Integer
        Public hInstance As Integer
        Public strFilter As String
        Public strCustomFilter As String
        Public intMaxCustFilter As Integer
        Public intFilterIndex As Integer
        ''' <summary>
        ''' Used for both input and output: it carries the initial file name in and receives the
        ''' chosen path, so it must already be padded to intMaxFile characters before the call.
        ''' </summary>
        Public strFile As String
        Public intMaxFile As Integer
        Public strFileTitle As String
        Public intMaxFileTitle As Integer
        Public strInitialDir As String
        Public strTitle As String
        Public lngFlags As Integer
        Public intFileOffset As Short
        Public intFileExtention As Short
        Public strDefExt As String
        Public lngCustData As Integer
        Public lngfnHook As Integer
        Public strTemplateName As String
    End Structure

    ' флаги для диалога открытия файла GetOpenFileName
    Private Const OFN_READONLY As Short = &H1s
    Private Const OFN_OVERWRITEPROMPT As Short = &H2s
    Private Const OFN_HIDEREADONLY As Short = &H4s
    Private Const OFN_NOCHANGEDIR As Short = &H8s
    Private Const OFN_SHOWHELP As Short = &H10s
    Private Const OFN_ENABLEHOOK As Short = &H20s
    Private Const OFN_ENABLETEMPLATE As Short = &H40s
    Private Const OFN_ENABLETEMPLATEHANDLE As Short = &H80s
    Private Const OFN_NOVALIDATE As Short = &H100s
    Private Const OFN_ALLOWMULTISELECT As Short = &H200s
    Private Const OFN_EXTENSIONDIFFERENT As Short = &H400s
    Private Const OFN_PATHMUSTEXIST As Short = &H800s
    Private Const OFN_FILEMUSTEXIST As Short = &H1000s
    Private Const OFN_CREATEPROMPT As Short = &H2000s
    Private Const OFN_SHAREAWARE As Short = &H4000s
    ''' <summary>
    ''' From this value on, the flags no longer fit in a Short (maximum 32767), so the constants
    ''' switch to Integer.
    ''' </summary>
    Private Const OFN_NOREADONLYRETURN As Integer = &H8000
    Private Const OFN_NOTESTFILECREATE As Integer = &H10000
    Private Const OFN_NONETWORKBUTTON As Integer = &H20000
    Private Const OFN_NOLONGNAMES As Integer = &H40000 ' force no long names for 4.x modules
    Private Const OFN_EXPLORER As Integer = &H80000 ' new look commdlg
    Private Const OFN_NODEREFERENCELINKS As Integer = &H100000
    Private Const OFN_LONGNAMES As Integer = &H200000 ' force long names for 3.x modules

    'These flags are not documented and subject to change in future implementations.
    Private Const OFN_ENABLEINCLUDENOTIFY As Integer = &H400000
    Private Const OFN_ENABLESIZING As Integer = &H800000

    ''' <summary>
    ''' The A aliases select the ANSI entry points, so string fields are marshalled as single-byte
    ''' text; a nonzero return means the user confirmed a file.
    ''' </summary>
    Private Declare Function GetOpenFileName Lib "comdlg32.dll" Alias "GetOpenFileNameA" (ByRef pOPENFILENAME As OPENFILENAME) As Integer
    Private Declare Function GetSaveFileName Lib "comdlg32.dll" Alias "GetSaveFileNameA" (ByRef pOPENFILENAME As OPENFILENAME) As Integer


    ''' <summary>
    ''' Restricts SHBrowseForFolder to file-system folders, so SHGetPathFromIDList can turn the
    ''' selection into a real path.
    ''' </summary>
    Private Const BIF_RETURNONLYFSDIRS = 1

    Private Const PI As Double = 3.14

    Private Structure BROWSEINFO
        Dim hOwner As Integer
        Dim pidlRoot As Integer
        Dim pszDisplayName As String
        Dim lpszTitle As String
        Dim ulFlags As Integer
        Dim lpfn As Integer
        Dim lParam As Integer
        Dim iImage As Integer
    End Structure

    Private Declare Function SHGetPathFromIDList Lib "shell32.dll" Alias "SHGetPathFromIDListA" (ByVal pidl As Integer, ByVal pszPath As String) As Integer

    Private Declare Sub CoTaskMemFree Lib "ole32.dll" (ByVal pv As Integer)

    Private Declare Function SHBrowseForFolder Lib "shell32.dll" Alias "SHBrowseForFolderA" (ByRef lpBrowseInfo As BROWSEINFO) As Integer

    Public Function BrowseFolder(ByRef szDialogTitle As String) As String
        Dim X As Integer
        Dim bi As BROWSEINFO
        Dim dwIList As Integer
        Dim szPath As String
        Dim wPos As Short

        ' Nothing becomes handle 0 here, so the folder dialog has no owner window.
        bi.hOwner = Nothing
        bi.lpszTitle = szDialogTitle
        bi.ulFlags = BIF_RETURNONLYFSDIRS
        dwIList = SHBrowseForFolder(bi)
        ' Preallocates a 512-character buffer for SHGetPathFromIDList to write into; the path is
        ' written followed by a null, and the remaining characters stay as spaces.
        szPath = Space(512)
        X = SHGetPathFromIDList(dwIList, szPath)
        ' The item list is freed whether or not a path was obtained, because only szPath is used
        ' after this point.
        CoTaskMemFree(dwIList)

        If X Then
            ' Trims at the terminating null; for example, a buffer holding C:\Data followed by a
            ' null gives wPos 8 and returns the first 7 characters, while a buffer with no null is
            ' kept whole.
            wPos = InStr(szPath, Chr(0))
            If wPos = 0 Then wPos = Len(szPath) + 1
            BrowseFolder = Left(szPath, wPos - 1)
        Else
            BrowseFolder = ""
        End If
    End Function


    ''' <summary>
    ''' The optional arguments are ByRef, so a caller's strInitDir and strFilename are rewritten: an
    ''' empty directory becomes the current one, and the file name comes back null-padded to 255
    ''' characters.
    ''' </summary>
    Public Function FileDialog( _
    Optional ByRef strInitDir As String = "", _
    Optional ByRef strFilter As String = "Все файлы" & Chr(0) & "*.*" & Chr(0) & Chr(0), _
    Optional ByRef intFilterIndex As Short = 1, _
    Optional ByRef strDefaultExt As String = "", _
    Optional ByRef strFilename As String = "", _
    Optional ByRef strDialogTitle As String = "Открытие файла", _
    Optional ByRef hWnd As Integer = -1, _
    Optional ByRef fOpenFile As Boolean = True, _
    Optional ByRef lngFlags As Integer = OFN_HIDEREADONLY Or OFN_PATHMUSTEXIST Or OFN_FILEMUSTEXIST)

        Dim strFileTitle As String
        Dim blnResult As Boolean
        Dim OFN As OPENFILENAME

        If strInitDir = "" Then strInitDir = CurDir()
        ' -1 stands for no owner window and is sent to the dialog as handle 0.
        If hWnd = -1 Then hWnd = 0

        ' Pads the name with nulls to 255 characters so the dialog has room for the chosen path;
        ' for example, test becomes 4 characters plus 251 nulls, and intMaxFile is then 255.
        strFilename = strFilename & New String(Chr(0), 255 - Len(strFilename))
        strFileTitle = New String(Chr(0), 255)

        ' The record size tells the dialog which layout of OPENFILENAME is being passed.
        OFN.longStructSize = Len(OFN)
        OFN.hwndOwner = hWnd
        OFN.strFilter = strFilter
        OFN.intFilterIndex = intFilterIndex
        OFN.strFile = strFilename
        OFN.intMaxFile = Len(strFilename)
        OFN.strFileTitle = strFileTitle
        OFN.intMaxFileTitle = Len(strFileTitle)
        OFN.strTitle = strDialogTitle
        OFN.lngFlags = lngFlags
        OFN.strDefExt = strDefaultExt
        OFN.strInitialDir = strInitDir
        OFN.hInstance = 0
        ' A 255-character buffer for the custom filter lets the dialog store a pattern the user
        ' types; intMaxCustFilter must match this length.
        OFN.strCustomFilter = New String(Chr(0), 255)
        OFN.intMaxCustFilter = 255
        OFN.lngfnHook = 0

        ' The same record drives both dialogs; only the entry point differs.
        If fOpenFile Then
            blnResult = GetOpenFileName(OFN)
        Else
            blnResult = GetSaveFileName(OFN)
        End If

        If blnResult Then
            ' The path comes back null-terminated inside the padded buffer, or already cut at the null.
            Dim iNull As Integer = InStr(1, OFN.strFile, Chr(0))
            ' When no null remains in the string, the whole string is taken as the path.
            If iNull = 0 Then iNull = Len(OFN.strFile) + 1
            FileDialog = Left(OFN.strFile, iNull - 1)
        Else
            FileDialog = ""
        End If
    End Function


    ' Using examples
    Private Sub cmdOpenFile_Click()

        Dim strInitDir As String = "C:\"
        ' Filter entries are description and pattern pairs separated by nulls; filter index 2
        ' selects the second pair, the JPEG files.
        Dim strFilter As String = "All Files (*.*)" & Chr(0) & "*.*" & Chr(0) & "JPEG Files (*.JPG)" & Chr(0) & "*.JPG" & Chr(0)
        Dim intFilterIndex As Short = 2
        Dim strDefaultExt As String = "jpg"
        Dim strFilename As String = "test"
        Dim strDialogTitle As String = "Открытие файла"
        Dim hWnd As Integer = -1
        Dim fOpenFile As Boolean = True
        ' The open dialog requires both the folder and the file to exist, and hides the read-only
        ' check box.
        Dim lngFlags As Integer = OFN_HIDEREADONLY Or OFN_PATHMUSTEXIST Or OFN_FILEMUSTEXIST

        Debug.Print(FileDialog(strInitDir, strFilter, intFilterIndex, strDefaultExt, strFilename, strDialogTitle, hWnd, fOpenFile, lngFlags))

    End Sub

    Private Sub cmdSaveFile_Click()

        Dim strInitDir As String = "C:\"
        Dim strFilter As String = "All Files (*.*)" & Chr(0) & "*.*" & Chr(0) & "JPEG Files (*.jpg)" & Chr(0) & "*.jpg" & Chr(0)
        Dim intFilterIndex As Short = 2
        Dim strDefaultExt As String = "png"
        Dim strFilename As String = "test"
        Dim strDialogTitle As String = "Сохранение файла"
        Dim hWnd As Integer = -1
        Dim fOpenFile As Boolean = False
        ' The save dialog only requires the folder to exist; the existing-file check is left out
        ' so that a new name can be entered.
        Dim lngFlags As Integer = OFN_PATHMUSTEXIST

        Debug.Print(FileDialog(strInitDir, strFilter, intFilterIndex, strDefaultExt, strFilename, strDialogTitle, hWnd, fOpenFile, lngFlags))

    End Sub
End Module
