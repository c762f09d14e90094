' Stand-in for the Windows shell's taskbar interop (TaskbarLib): ITaskbarList3 with the TaskbarList
' class, and the jump list's ICustomDestinationList (DestinationList), IObjectCollection
' (EnumerableObjectCollection) and IShellLinkW with its property store (ShellLink). There is no
' taskbar here: the taskbar list keeps the thumbnail buttons, the progress value and the progress
' state it is given, and the destination list the tasks of the jump list it commits; each change is
' written to the standard output. Only the members the player's TaskBar calls.

Namespace TaskbarLib

  <Flags>
  Public Enum THUMBBUTTONMASK As UInteger
    THB_BITMAP = 1
    THB_ICON = 2
    THB_TOOLTIP = 4
    THB_FLAGS = 8
  End Enum

  <Flags>
  Public Enum THUMBBUTTONFLAGS As UInteger
    THBF_ENABLED = 0
    THBF_DISABLED = 1
    THBF_DISMISSONCLICK = 2
    THBF_NOBACKGROUND = 4
    THBF_HIDDEN = 8
    THBF_NONINTERACTIVE = &H10
  End Enum

  Public Enum TBPFLAG
    TBPF_NOPROGRESS = 0
    TBPF_INDETERMINATE = 1
    TBPF_NORMAL = 2
    TBPF_ERROR = 4
    TBPF_PAUSED = 8
  End Enum

  ''' <summary>A thumbnail toolbar button: which members count (dwMask), its id, icon, tooltip and flags.</summary>
  Public Structure THUMBBUTTON
    Public dwMask As THUMBBUTTONMASK
    Public iId As UInteger
    Public iBitmap As UInteger
    Public hIcon As IntPtr
    Public szTip As String
    Public dwFlags As THUMBBUTTONFLAGS
  End Structure

  Public Structure PROPERTYKEY
    Public fmtid As Guid
    Public pid As UInteger
  End Structure

  ''' <summary>A property value: its variant type and the value.</summary>
  Public Structure PROPVARIANT
    Public vt As UShort
    Public value As Object
  End Structure

  Public Interface ITaskbarList3
    Sub HrInit()
    Sub SetProgressValue(ByVal hwnd As IntPtr, ByVal ullCompleted As ULong, ByVal ullTotal As ULong)
    Sub SetProgressState(ByVal hwnd As IntPtr, ByVal tbpFlags As TBPFLAG)
    Sub ThumbBarAddButtons(ByVal hwnd As IntPtr, ByVal cButtons As UInteger, ByVal pButton As THUMBBUTTON())
    Sub ThumbBarUpdateButtons(ByVal hwnd As IntPtr, ByVal cButtons As UInteger, ByVal pButton As THUMBBUTTON())
  End Interface

  Public Interface IObjectArray
    Sub GetCount(ByRef pcObjects As UInteger)
    Sub GetAt(ByVal uiIndex As UInteger, ByRef riid As Guid, ByRef ppv As Object)
  End Interface

  Public Interface IObjectCollection
    Inherits IObjectArray
    Sub AddObject(ByVal punk As Object)
  End Interface

  Public Interface ICustomDestinationList
    Sub BeginList(ByRef pcMinSlots As UInteger, ByRef riid As Guid, ByRef ppv As Object)
    Sub AddUserTasks(ByVal poa As IObjectArray)
    Sub CommitList()
  End Interface

  Public Interface IShellLinkW
    Sub SetPath(ByVal pszFile As String)
    Sub SetArguments(ByVal pszArgs As String)
  End Interface

  Public Interface IPropertyStore
    Sub SetValue(ByRef key As PROPERTYKEY, ByRef pv As PROPVARIANT)
    Sub Commit()
  End Interface

  ''' <summary>
  ''' The taskbar list. There is one taskbar, so what it shows is kept once for every instance: the
  ''' buttons of the window they were last added to, by their id, and the progress and its state.
  ''' </summary>
  Public Class TaskbarList
    Implements ITaskbarList3

    Public Shared ReadOnly Buttons As New SortedDictionary(Of UInteger, THUMBBUTTON)
    Public Shared ProgressState As TBPFLAG = TBPFLAG.TBPF_NOPROGRESS
    Public Shared ProgressValue As ULong
    Public Shared ProgressTotal As ULong
    Private Shared buttonsWindow As IntPtr

    Public Sub HrInit() Implements ITaskbarList3.HrInit
    End Sub

    Public Sub SetProgressValue(ByVal hwnd As IntPtr, ByVal ullCompleted As ULong, ByVal ullTotal As ULong) Implements ITaskbarList3.SetProgressValue
      ProgressValue = ullCompleted
      ProgressTotal = ullTotal
      Console.WriteLine("taskbar: progress " & ullCompleted & " of " & ullTotal)
    End Sub

    Public Sub SetProgressState(ByVal hwnd As IntPtr, ByVal tbpFlags As TBPFLAG) Implements ITaskbarList3.SetProgressState
      ProgressState = tbpFlags
      Console.WriteLine("taskbar: progress state " & tbpFlags.ToString())
    End Sub

    Public Sub ThumbBarAddButtons(ByVal hwnd As IntPtr, ByVal cButtons As UInteger, ByVal pButton As THUMBBUTTON()) Implements ITaskbarList3.ThumbBarAddButtons
      ' A window's buttons can be added once; later calls only update them.
      If hwnd = buttonsWindow Then Throw New InvalidOperationException("The thumbnail buttons were added already.")
      buttonsWindow = hwnd
      Buttons.Clear()
      ThumbBarUpdateButtons(hwnd, cButtons, pButton)
    End Sub

    Public Sub ThumbBarUpdateButtons(ByVal hwnd As IntPtr, ByVal cButtons As UInteger, ByVal pButton As THUMBBUTTON()) Implements ITaskbarList3.ThumbBarUpdateButtons
      For i As Integer = 0 To CInt(cButtons) - 1
        Dim button As THUMBBUTTON = If(Buttons.ContainsKey(pButton(i).iId), Buttons(pButton(i).iId), New THUMBBUTTON With {.iId = pButton(i).iId})
        ' Only the members the mask names change.
        If (pButton(i).dwMask And THUMBBUTTONMASK.THB_ICON) <> 0 Then button.hIcon = pButton(i).hIcon
        If (pButton(i).dwMask And THUMBBUTTONMASK.THB_TOOLTIP) <> 0 Then button.szTip = pButton(i).szTip
        If (pButton(i).dwMask And THUMBBUTTONMASK.THB_FLAGS) <> 0 Then button.dwFlags = pButton(i).dwFlags
        button.dwMask = button.dwMask Or pButton(i).dwMask
        Buttons(button.iId) = button
      Next
      Console.WriteLine("taskbar: buttons " & String.Join(", ", From b In Buttons.Values Where (b.dwFlags And THUMBBUTTONFLAGS.THBF_HIDDEN) = 0 Select b.szTip & If((b.dwFlags And THUMBBUTTONFLAGS.THBF_DISABLED) <> 0, " (disabled)", "")))
    End Sub
  End Class

  Public Class EnumerableObjectCollection
    Implements IObjectCollection

    Private ReadOnly items As New List(Of Object)

    Public Sub AddObject(ByVal punk As Object) Implements IObjectCollection.AddObject
      items.Add(punk)
    End Sub

    Public Sub GetCount(ByRef pcObjects As UInteger) Implements IObjectArray.GetCount
      pcObjects = CUInt(items.Count)
    End Sub

    Public Sub GetAt(ByVal uiIndex As UInteger, ByRef riid As Guid, ByRef ppv As Object) Implements IObjectArray.GetAt
      ppv = items(CInt(uiIndex))
    End Sub
  End Class

  ''' <summary>A shell link: the program it starts, with its arguments, and its title (PKEY_Title).</summary>
  Public Class ShellLink
    Implements IShellLinkW, IPropertyStore

    Private Shared ReadOnly titleKey As New PROPERTYKEY With {.fmtid = New Guid("F29F85E0-4FF9-1068-AB91-08002B27B3D9"), .pid = 2}
    Public Path As String
    Public Arguments As String
    Public Title As String

    Public Sub SetPath(ByVal pszFile As String) Implements IShellLinkW.SetPath
      Path = pszFile
    End Sub

    Public Sub SetArguments(ByVal pszArgs As String) Implements IShellLinkW.SetArguments
      Arguments = pszArgs
    End Sub

    Public Sub SetValue(ByRef key As PROPERTYKEY, ByRef pv As PROPVARIANT) Implements IPropertyStore.SetValue
      If key.fmtid = titleKey.fmtid AndAlso key.pid = titleKey.pid Then Title = CStr(pv.value)
    End Sub

    Public Sub Commit() Implements IPropertyStore.Commit
    End Sub
  End Class

  ''' <summary>The jump list: the tasks of the list last committed are kept once for every instance.</summary>
  Public Class DestinationList
    Implements ICustomDestinationList

    Public Shared ReadOnly Tasks As New List(Of ShellLink)
    Private ReadOnly pendingTasks As New List(Of ShellLink)

    Public Sub BeginList(ByRef pcMinSlots As UInteger, ByRef riid As Guid, ByRef ppv As Object) Implements ICustomDestinationList.BeginList
      pcMinSlots = 10
      ppv = New EnumerableObjectCollection()
      pendingTasks.Clear()
    End Sub

    Public Sub AddUserTasks(ByVal poa As IObjectArray) Implements ICustomDestinationList.AddUserTasks
      Dim count As UInteger
      poa.GetCount(count)
      For i As Integer = 0 To CInt(count) - 1
        Dim task As Object = Nothing
        poa.GetAt(CUInt(i), GetType(IShellLinkW).GUID, task)
        pendingTasks.Add(DirectCast(task, ShellLink))
      Next
    End Sub

    Public Sub CommitList() Implements ICustomDestinationList.CommitList
      Tasks.Clear()
      Tasks.AddRange(pendingTasks)
      Console.WriteLine("taskbar: jump list " & String.Join(", ", From t In Tasks Select t.Title & " (" & t.Arguments & ")"))
    End Sub
  End Class

End Namespace
