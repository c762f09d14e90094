' Wraps the Windows shell folder-browse dialog as a component through P/Invoke. Callers set
' RootFolder, Description and optionally SelectedFolder, and then call ShowDialog. ShowDialog
' fills a BrowseInfo, runs SHBrowseForFolder with BrowseCallback hooked in, converts the returned
' item list to a path and stores that path in SelectedFolder. Item lists returned by the shell are
' freed with FreeCoTaskMem, and the display-name buffer with FreeHGlobal.
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Security
Imports System.Text

<SuppressUnmanagedCodeSecurity>
Friend NotInheritable Class SpecialFolderBrowser
    Inherits Component

    ''' <summary>
    ''' Desktop is enumeration value 0, which ShowDialog treats as "no root": rootPidl stays zero
    ''' and no root item list is requested.
    ''' </summary>
    Public RootFolder As System.Environment.SpecialFolder
    Public Description As String
    ''' <summary>
    ''' The value set here before ShowDialog is preselected in the dialog. After OK it holds the
    ''' chosen path.
    ''' </summary>
    Public SelectedFolder As FolderPath

    Public Sub New()
        Me.RootFolder = System.Environment.SpecialFolder.Desktop
        Me.Description = ""
        Me.SelectedFolder = FolderPath.Empty
    End Sub

    Public Function ShowDialog(owner As IWin32Window) As DialogResult
        Dim rootPidl As IntPtr = IntPtr.Zero
        If Me.RootFolder <> 0 Then
            SpecialFolderBrowser.SHGetSpecialFolderLocation(owner.Handle, CInt(Me.RootFolder), rootPidl)
        End If

        Dim resultPidl As IntPtr = IntPtr.Zero
        Try
            Dim displayName As IntPtr
            Dim path As StringBuilder
            Dim info As BrowseInfo = New BrowseInfo()
            displayName = Marshal.AllocHGlobal(520)

            ' The display-name buffer is freed right after the dialog returns, because only the
            ' path conversion below is used.
            Try
                info.OwnerHandle = owner.Handle
                info.RootPidl = rootPidl
                info.Callback = New BrowseCallbackProc(AddressOf Me.BrowseCallback)
                info.DisplayName = displayName
                ' An empty Description falls back to a localised default title.
                If Me.Description.Length <> 0 Then
                    info.Title = Me.Description
                Else
                    info.Title = Localiser.GetText("Main.msg.Sootff", "Select one of the following folders:")
                End If

                info.Flags = 113
                resultPidl = SpecialFolderBrowser.SHBrowseForFolder(info)
            Finally
                Marshal.FreeHGlobal(displayName)
            End Try

            path = New StringBuilder(260)
            ' The result is OK only when the dialog returned an item that converts to a
            ' file-system path. Otherwise the result is Cancel and SelectedFolder keeps its
            ' previous value.
            If resultPidl <> IntPtr.Zero AndAlso SpecialFolderBrowser.SHGetPathFromIDList(resultPidl, path) <> 0 Then
                Me.SelectedFolder = New FolderPath(path.ToString())
                Return DialogResult.OK
            End If

            Return DialogResult.Cancel
        Finally
            ' Both item lists are freed on every exit path, including exceptions.
            If rootPidl <> IntPtr.Zero Then
                Marshal.FreeCoTaskMem(rootPidl)
            End If

            If resultPidl <> IntPtr.Zero Then
                Marshal.FreeCoTaskMem(resultPidl)
            End If
        End Try
    End Function

    ''' <summary>
    ''' On message 1, the callback sends the localised "Select" text to the dialog. If
    ''' SelectedFolder is set, it also sends that folder's path in two further messages. Each string
    ''' buffer is freed once SendMessage has returned. Messages 3 and 4 return 1, and every other
    ''' message returns 0.
    ''' </summary>
    Private Function BrowseCallback(hwnd As IntPtr, message As Integer, lParam As IntPtr, data As IntPtr) As Integer
        Select Case message
            Case 1
                Dim text As IntPtr = Marshal.StringToHGlobalUni(Localiser.GetText("Main.btn.Select", "Select"))
                SpecialFolderBrowser.SendMessage(hwnd, 1129, New IntPtr(1), text)
                Marshal.FreeHGlobal(text)
                If Not Me.SelectedFolder.IsEmpty() Then
                    text = Marshal.StringToHGlobalUni(Me.SelectedFolder.Path)
                    SpecialFolderBrowser.SendMessage(hwnd, 1127, New IntPtr(1), text)
                    SpecialFolderBrowser.SendMessage(hwnd, 1130, New IntPtr(1), text)
                    Marshal.FreeHGlobal(text)
                End If
            Case 3, 4
                Return 1
        End Select

        Return 0
    End Function

    <DllImport("shell32.dll", CharSet:=CharSet.Auto)>
    Private Shared Function SHGetSpecialFolderLocation(p0 As IntPtr, p1 As Integer, ByRef p2 As IntPtr) As Integer
    End Function

    <DllImport("shell32.dll", CharSet:=CharSet.Auto)>
    Private Shared Function SHGetPathFromIDList(p0 As IntPtr, p1 As StringBuilder) As Integer
    End Function

    Private Delegate Function BrowseCallbackProc(p0 As IntPtr, p1 As Integer, p2 As IntPtr, p3 As IntPtr) As Integer

    <DllImport("shell32.dll", CharSet:=CharSet.Auto)>
    Private Shared Function SHBrowseForFolder(ByRef p0 As BrowseInfo) As IntPtr
    End Function

    <DllImport("user32.dll")>
    Private Shared Function SendMessage(p0 As IntPtr, p1 As Integer, p2 As IntPtr, p3 As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' Marshalled field by field in declaration order, so the order of the fields must not change.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)>
    Private Structure BrowseInfo
        Public OwnerHandle As IntPtr

        Public RootPidl As IntPtr

        Public DisplayName As IntPtr

        <MarshalAs(UnmanagedType.LPTStr)>
        Public Title As String

        Public Flags As Integer

        ''' <summary>
        ''' Passed to native code as a function pointer that the shell calls during the dialog.
        ''' </summary>
        <MarshalAs(UnmanagedType.FunctionPtr)>
        Public Callback As BrowseCallbackProc

        Public LParam As IntPtr

        Public ImageIndex As Integer
    End Structure
End Class
