' Shows the shell's folder picker, starting at SelectedPath, and writes the chosen folder back to
' it. When the root folder can't be resolved, the Windows Forms FolderBrowserDialog is used
' instead. ShowDialog fills a BROWSEINFO with the root, owner, title, flags and CallBack, then
' blocks in SHBrowseForFolder. During that call the shell invokes CallBack to relabel the button,
' preselect SelectedPath and report validation failures through ValidationFailed. Afterwards the
' returned item ID list is turned into a path, and the shell allocator releases the ID lists.
' NativeMethods holds the P/Invoke declarations, the structure layout and the allocator interface.
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports System.Security
Imports System.Windows.Forms

Namespace Controls
Friend NotInheritable Class FolderBrowser
    Inherits Component


    ' Events
    Public Event ValidationFailed As CancelEventHandler


    ' Fields

    Public Description As String = ""

    ''' <summary>
    ''' CallBack reads this to preselect a folder, and it is replaced only when a folder is chosen;
    ''' an empty value preselects nothing.
    ''' </summary>
    Public SelectedPath As FolderLocation = FolderLocation.Empty

    ''' <summary>
    ''' Passed as the folder number to SHGetSpecialFolderLocation, so the browse tree starts at that
    ''' folder.
    ''' </summary>
    Private rootFolderProperty As Environment.SpecialFolder = Environment.SpecialFolder.Desktop

    Private Const WM_USER As Integer = 1024
    ''' <summary>
    ''' These are the codes the shell passes to CallBack; only the initialisation code and the two
    ''' validation-failure codes trigger any action.
    ''' </summary>
    Private Const BFFM_INITIALIZED As Integer = 1
    Private Const BFFM_SELCHANGED As Integer = 2
    Private Const BFFM_VALIDATEFAILEDA As Integer = 3
    Private Const BFFM_VALIDATEFAILEDW As Integer = 4
    Private Const BFFM_IUNKNOWN As Integer = 5


    ' Properties

    <DefaultValue(GetType(Environment.SpecialFolder), "Desktop")> _
    Public Property RootFolder() As Environment.SpecialFolder
        Get
            Return rootFolderProperty
        End Get
        Set(ByVal value As Environment.SpecialFolder)
            rootFolderProperty = value
        End Set
    End Property


    ' Methods
    Private Function CallBack(ByVal hwnd As IntPtr, ByVal msg As Integer, ByVal lParam As IntPtr, ByVal lpData As IntPtr) As Integer
        Select Case msg
            Case BFFM_INITIALIZED

                ' The label is copied into unmanaged memory for the message and freed in the
                ' Finally, after SendMessage has returned.
                Dim buttonLabel As IntPtr = Marshal.StringToHGlobalUni(Localisation.GetTranslation("Main.btn.Select", "Select"))
                Try
                    NativeMethods.SendMessage(hwnd, 1129, New IntPtr(1), buttonLabel)
                Finally
                    Marshal.FreeHGlobal(buttonLabel)
                End Try

                If Not SelectedPath.IsEmpty Then
                    Dim file As IntPtr = Marshal.StringToHGlobalUni(SelectedPath.Location)
                    Try
                        ' On NT platforms the path goes out in two messages, and on other
                        ' platforms in one different message, each with wParam 1.
                        If (Environment.OSVersion.Platform = PlatformID.Win32NT) Then
                            NativeMethods.SendMessage(hwnd, 1127, New IntPtr(1), file)
                            NativeMethods.SendMessage(hwnd, 1130, New IntPtr(1), file)
                        Else
                            NativeMethods.SendMessage(hwnd, 1126, New IntPtr(1), file)
                        End If
                    Finally
                        Marshal.FreeHGlobal(file)
                    End Try
                End If
                Return 0

            Case BFFM_SELCHANGED
                Return 0
            ' Both the ANSI and the wide validation-failure codes raise the event. A handler that
            ' sets Cancel makes the callback return 0; otherwise, including when no handler is
            ' attached, it returns 1.
            Case BFFM_VALIDATEFAILEDA, BFFM_VALIDATEFAILEDW
                Dim args As CancelEventArgs = New CancelEventArgs
                RaiseEvent ValidationFailed(Me, args)
                If args.Cancel Then
                    Return 0
                End If

                Return 1
        End Select

        Return 0
    End Function

    Public Function ShowDialog() As DialogResult
        ' A Nothing owner makes the overload below take the active window as owner.
        Return Me.ShowDialog(Nothing)
    End Function

    Public Function ShowDialog(ByVal owner As IWin32Window) As DialogResult
        Dim browseInfo As NativeMethods.Shell32.BROWSEINFO
        Dim pidlMalloc As NativeMethods.IMalloc
        Dim returnValue As IntPtr = IntPtr.Zero
        Dim pidlRoot As IntPtr = IntPtr.Zero
        Dim hwndOwner As IntPtr
        If (Not owner Is Nothing) Then
            hwndOwner = owner.Handle
        Else
            hwndOwner = NativeMethods.GetActiveWindow
        End If

        ' If the root folder can't be resolved (no shell, as under Mono), Windows Forms' own folder
        ' dialog is shown before anything is allocated, so the cleanup below never sees an empty root.
        NativeMethods.Shell32.SHGetSpecialFolderLocation(hwndOwner, CInt(Me.RootFolder), pidlRoot)
        If (pidlRoot = IntPtr.Zero) Then
            ' The path is converted with ToSystemPath on the way in and FromSystemPath on the way
            ' out; any result other than OK becomes Cancel and leaves SelectedPath unchanged.
            Using dialog As New FolderBrowserDialog With {.Description = Me.Description, .SelectedPath = Win32.NativeIO.ToSystemPath(Me.SelectedPath.Location)}
                If dialog.ShowDialog(owner) <> DialogResult.OK Then Return DialogResult.Cancel
                Me.SelectedPath = New FolderLocation(Win32.NativeIO.FromSystemPath(dialog.SelectedPath))
            End Using
            Return DialogResult.OK
        End If

        Try
            browseInfo = New NativeMethods.Shell32.BROWSEINFO
            ' The display-name buffer holds 260 characters at the system character size; it is
            ' needed only while SHBrowseForFolder runs, so it is freed as soon as that call
            ' returns.
            Dim buffer As IntPtr = Marshal.AllocHGlobal(260 * Marshal.SystemDefaultCharSize)

            Try
                browseInfo.pidlRoot = pidlRoot
                browseInfo.hwndOwner = hwndOwner
                ' browseInfo keeps the delegate referenced for the whole blocking call, during
                ' which the shell calls back into CallBack.
                browseInfo.callback = New NativeMethods.Shell32.BFFCALLBACK(AddressOf Me.CallBack)
                browseInfo.pszDisplayName = buffer
                If (Me.Description.Length = 0) Then
                    ' With an empty Description, the translated default title is shown.
                    browseInfo.lpszTitle = Localisation.GetTranslation("Main.msg.Sootff", "Select one of the following folders:")
                Else
                    browseInfo.lpszTitle = Me.Description
                End If

                ' The flags add up to 1 + 16 + 32 + 64 = 113: file system only, an edit box,
                ' validation of typed names (which leads to the validation-failure callback), and
                ' the newer dialog style.
                browseInfo.ulFlags = NativeMethods.Shell32.BffStyles.RestrictToFilesystem Or NativeMethods.Shell32.BffStyles.ShowTextBox Or NativeMethods.Shell32.BffStyles.ValidateSelection Or NativeMethods.Shell32.BffStyles.NewDialogStyle
                returnValue = NativeMethods.Shell32.SHBrowseForFolder(browseInfo)
            Finally
                Marshal.FreeHGlobal(buffer)
            End Try

            ' A zero ID list is reported as Cancel; the Finally below still releases the root.
            If (returnValue = IntPtr.Zero) Then
                Return DialogResult.Cancel
            End If

            Const MAX_PATH = 260
            Dim sb As StringBuilder = New StringBuilder(MAX_PATH)
            ' An item without a file-system path makes this return 0, which is also reported as
            ' Cancel.
            If (NativeMethods.Shell32.SHGetPathFromIDList(returnValue, sb) = 0) Then
                Return DialogResult.Cancel
            End If

            ' SelectedPath changes only right before OK is returned.
            Me.SelectedPath = New FolderLocation(sb.ToString)
        Finally
            ' Runs on every exit once the root has been resolved, including both Cancel returns,
            ' and releases the root and any result ID list through the shell allocator.
            pidlMalloc = Nothing
            NativeMethods.Shell32.SHGetMalloc(pidlMalloc)
            pidlMalloc.Free(pidlRoot)
            If (returnValue <> IntPtr.Zero) Then
                pidlMalloc.Free(returnValue)
            End If
        End Try

        Return DialogResult.OK
    End Function


    ' Nested Types
    <SuppressUnmanagedCodeSecurity()> _
    Private Class NativeMethods

        ' Nested Types
        Public Class Shell32

            ' Nested Types
            Public Delegate Function BFFCALLBACK(hwnd As IntPtr, uMsg As Integer, lParam As IntPtr, lpData As IntPtr) As Integer

            ''' <summary>
            ''' These values are combined with Or into BROWSEINFO.ulFlags.
            ''' </summary>
            <Flags()> _
            Public Enum BffStyles As Integer
                BrowseForComputer = 4096
                BrowseForEverything = 16384
                BrowseForPrinter = 8192
                IncludeFiles = 16384
                NewDialogStyle = 64
                NoNewFolderButton = 512
                RestrictToDomain = 2
                RestrictToFilesystem = 1
                RestrictToSubfolders = 8
                ShowShareable = 32768
                ShowTextBox = 16
                ValidateSelection = 32
                AddUsageHint = 256
            End Enum


            ' Nested Types
            <StructLayout(LayoutKind.Sequential, Pack:=8)> _
            Public Structure BROWSEINFO

                Public hwndOwner As IntPtr
                Public pidlRoot As IntPtr
                Public pszDisplayName As IntPtr

                <MarshalAs(UnmanagedType.LPTStr)> _
                Public lpszTitle As String

                Public ulFlags As Integer
                <MarshalAs(UnmanagedType.FunctionPtr)> _
                Public callback As BFFCALLBACK
                Public lParam As IntPtr
                Public iImage As Integer
            End Structure


            ' Methods
            <DllImport("shell32.dll", CharSet:=CharSet.Auto)> _
            Public Shared Function SHBrowseForFolder(ByRef bi As BROWSEINFO) As IntPtr
            End Function

            <DllImport("shell32.dll")> _
            Public Shared Function SHGetMalloc(ByRef ppMalloc As IMalloc) As Integer
            End Function

            <DllImport("shell32.dll", CharSet:=CharSet.Auto)> _
            Public Shared Function SHGetPathFromIDList(pidl As IntPtr, path As StringBuilder) As Integer
            End Function

            <DllImport("shell32.dll", CharSet:=CharSet.Auto)> _
            Public Shared Function SHGetSpecialFolderLocation(hwndOwner As IntPtr, nFolder As Integer, ByRef ppidl As IntPtr) As Integer
            End Function
        End Class


        ' Nested Types
        <InterfaceType(ComInterfaceType.InterfaceIsIUnknown), Guid("00000002-0000-0000-C000-000000000046")> _
        Public Interface IMalloc

            ' Methods
            <PreserveSig()> _
            Function Alloc(<[In]()> cb As Integer) As IntPtr

            <PreserveSig()> _
            Function Realloc(<[In]()> pv As IntPtr, <[In]()> cb As Integer) As IntPtr

            <PreserveSig()> _
            Sub Free(<[In]()> pv As IntPtr)

            <PreserveSig()> _
             Function GetSize(<[In]()> pv As IntPtr) As Integer

            <PreserveSig()> _
             Function DidAlloc(pv As IntPtr) As Integer

            <PreserveSig()> _
             Sub HeapMinimize()
        End Interface


        ' Methods
        <DllImport("user32.dll", EntryPoint:="SendMessage")> _
        Public Shared Function SendMessage(hwnd As IntPtr, msg As Integer, wp As IntPtr, lp As IntPtr) As Integer
        End Function

        <DllImport("user32.dll", EntryPoint:="GetActiveWindow")> _
        Public Shared Function GetActiveWindow() As IntPtr
        End Function
    End Class
End Class
End Namespace
