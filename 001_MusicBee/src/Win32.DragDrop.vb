Imports System.Runtime.InteropServices

Partial Friend Module Win32

    ''' <summary>
    ''' The files of a drag from the player, offered to other programs as a file drop.
    ''' </summary>
    Public NotInheritable Class CustomDataObject
        Inherits DataObject

        ''' <summary>
        ''' The base DataObject stores the paths under the FileDrop format, which is the form other
        ''' programs read a dropped file list from.
        ''' </summary>
        Public Sub New(filePaths As String())
            MyBase.New(DataFormats.FileDrop, filePaths)
        End Sub
    End Class

    ''' <summary>
    ''' Drags with the shell's drag image: the drop target reports the pointer to the shell's drag
    ''' image helper. ActiveDropTarget and ActiveDropTargetIndex tell where a drop inside the player
    ''' goes.
    ''' </summary>
    Public NotInheritable Class CustomDragDrop

        ''' <summary>
        ''' The class has only shared members, so it is never instantiated.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' These are shared fields, so the whole process has one active target. A second drag
        ''' overwrites what the first one set.
        ''' </summary>
        Public Shared ActiveDropTarget As ContentLocation
        Public Shared ActiveDropTargetIndex As Integer

        ''' <summary>
        ''' Sequential layout makes the two integers match the native POINT the helper reads, X
        ''' first and then Y.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential)>
        Private Structure POINTAPI
            Public X As Integer
            Public Y As Integer
        End Structure

        ''' <summary>
        ''' The interface binds by vtable slot because it derives only from IUnknown, so the order
        ''' of these members must stay as it is. With PreserveSig, a failing HRESULT comes back as
        ''' the return value instead of being thrown.
        ''' </summary>
        <ComImport, Guid("4657278B-411B-11D2-839A-00C04FD918D0"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
        Private Interface IDropTargetHelper
            <PreserveSig> Function DragEnter(hwndTarget As IntPtr, <MarshalAs(UnmanagedType.Interface)> dataObject As ComTypes.IDataObject, ByRef pt As POINTAPI, effect As Integer) As Integer
            <PreserveSig> Function DragLeave() As Integer
            <PreserveSig> Function DragOver(ByRef pt As POINTAPI, effect As Integer) As Integer
            <PreserveSig> Function Drop(<MarshalAs(UnmanagedType.Interface)> dataObject As ComTypes.IDataObject, ByRef pt As POINTAPI, effect As Integer) As Integer
            <PreserveSig> Function Show(fShow As Boolean) As Integer
        End Interface

        ''' <summary>
        ''' This is the class id that GetHelper activates. It is distinct from the interface id
        ''' declared above.
        ''' </summary>
        Private Shared ReadOnly dragDropHelperClassId As New Guid("4657278A-411B-11D2-839A-00C04FD918D0")
        Private Shared helper As IDropTargetHelper
        Private Shared helperCreated As Boolean

        ''' <summary>
        ''' The shell's drag image helper, or Nothing where the system has none.
        ''' </summary>
        Private Shared Function GetHelper() As IDropTargetHelper
            If Not helperCreated Then
                ' The flag is set before any attempt, so a non-Windows system or a failed creation
                ' is never retried and helper stays Nothing.
                helperCreated = True
                ' Only Windows has the shell's helper; elsewhere creating a COM class aborts the runtime.
                If Environment.OSVersion.Platform <> PlatformID.Win32NT Then Return Nothing
                Try
                    Dim helperType As Type = Type.GetTypeFromCLSID(dragDropHelperClassId, False)
                    ' TryCast gives Nothing when the created object lacks the interface, and
                    ' GetTypeFromCLSID is told not to throw.
                    If helperType IsNot Nothing Then helper = TryCast(Activator.CreateInstance(helperType), IDropTargetHelper)
                Catch ex As Exception When TypeOf ex Is COMException OrElse TypeOf ex Is NotSupportedException OrElse TypeOf ex Is NotImplementedException OrElse TypeOf ex Is TypeLoadException
                    ' Only these exception kinds are caught here. Any other escapes from the first
                    ' drag call, and because helperCreated is already True, every later call then
                    ' returns Nothing.
                    helper = Nothing
                End Try
            End If
            Return helper
        End Function

        Private Shared Function ToPoint(pt As Point) As POINTAPI
            Return New POINTAPI With {.X = pt.X, .Y = pt.Y}
        End Function

        ''' <summary>
        ''' The call is passed straight to Control.DoDragDrop, which returns only when the drag ends
        ''' and gives the effect the target chose.
        ''' </summary>
        Public Shared Function DoDragDrop(source As Control, data As CustomDataObject, allowedEffects As DragDropEffects) As DragDropEffects
            Return source.DoDragDrop(data, allowedEffects)
        End Function

        ''' <summary>
        ''' The helper needs the COM form of the data. A data object without ComTypes.IDataObject is
        ''' silently given no drag image, and the HRESULT is dropped.
        ''' </summary>
        Public Shared Sub OnDragEnter(target As Control, data As IDataObject, pt As Point, effect As DragDropEffects)
            Dim comData As ComTypes.IDataObject = TryCast(data, ComTypes.IDataObject)
            Dim dropHelper As IDropTargetHelper = GetHelper()
            If dropHelper Is Nothing OrElse comData Is Nothing Then Return
            dropHelper.DragEnter(target.Handle, comData, ToPoint(pt), CInt(effect))
        End Sub

        ''' <summary>
        ''' Pass pt in the same coordinates used for OnDragEnter, because the helper receives it
        ''' unchanged.
        ''' </summary>
        Public Shared Sub OnDragOver(pt As Point, effect As DragDropEffects)
            Dim dropHelper As IDropTargetHelper = GetHelper()
            If dropHelper Is Nothing Then Return
            dropHelper.DragOver(ToPoint(pt), CInt(effect))
        End Sub

        ''' <summary>
        ''' Call this after OnDragEnter when the pointer leaves without dropping. OnDragDrop ends
        ''' the image in the other case.
        ''' </summary>
        Public Shared Sub OnDragLeave()
            Dim dropHelper As IDropTargetHelper = GetHelper()
            If dropHelper Is Nothing Then Return
            dropHelper.DragLeave()
        End Sub

        Public Shared Sub OnDragDrop(data As IDataObject, pt As Point, effect As DragDropEffects)
            Dim comData As ComTypes.IDataObject = TryCast(data, ComTypes.IDataObject)
            Dim dropHelper As IDropTargetHelper = GetHelper()
            If dropHelper Is Nothing OrElse comData Is Nothing Then Return
            dropHelper.Drop(comData, ToPoint(pt), CInt(effect))
        End Sub
    End Class

End Module
