Imports System.Runtime.InteropServices

''' <summary>
''' What the settings keep of an installed plug-in: its file, name and description, whether it
''' is enabled and the height of its settings panel.
''' </summary>
Friend NotInheritable Class PluginState
  Public Url As Url
  Public Title As String
  Public Description As String
  Public Enabled As Boolean
  Public SettingsPanelHeight As Integer

  Public Sub New(ByVal url As Url, ByVal title As String, ByVal description As String, ByVal enabled As Boolean, ByVal settingsPanelHeight As Integer)
    Me.Url = url
    Me.Title = title
    Me.Description = description
    Me.Enabled = enabled
    Me.SettingsPanelHeight = settingsPanelHeight
  End Sub

  ''' <summary>
  ''' The id the plug-in gets from its name, as Plugin works it out.
  ''' </summary>
  Public ReadOnly Property Id As Integer
    Get
      Return -Math.Abs(StringComparer.OrdinalIgnoreCase.GetHashCode(If(Title, "")))
    End Get
  End Property
End Class

''' <summary>
''' A panel a plug-in draws in, docked where the plug-in asked for it.
''' </summary>
Friend NotInheritable Class PluginPanelInfo
  Public ReadOnly Panel As Control
  Public ReadOnly Plugin As Plugin
  Public ReadOnly Dock As PluginPanelDock

  Public Sub New(ByVal panel As Control, ByVal plugin As Plugin, ByVal dock As PluginPanelDock)
    Me.Panel = panel
    Me.Plugin = plugin
    Me.Dock = dock
  End Sub
End Class

''' <summary>
''' The panel of the program's layout that a plug-in is given to draw in.
''' </summary>
Friend Class PluginDrawingPanel
  Inherits Panel

  ''' <summary>
  ''' The id of the plug-in the panel is for, and the plug-in once it is bound.
  ''' </summary>
  Public ReadOnly ClassId As Integer
  Public Plugin As Plugin

  Public Sub New(ByVal classId As Integer)
    Me.ClassId = classId
    DoubleBuffered = True
  End Sub
End Class

''' <summary>
''' A visualiser found in the Plugins folder: its file name (the id the settings keep) and name.
''' </summary>
Friend NotInheritable Class VisualPlugin
  Public Id As String
  Public Name As String

  Public Overrides Function ToString() As String
    Return Name
  End Function
End Class

''' <summary>
''' A function a plug-in adds to naming templates ($Name(...)): the plug-in's method, called with
''' the values of the template's arguments.
''' </summary>
Friend NotInheritable Class PluginCustomFunctionInfo
  Public ReadOnly Name As String
  Public ReadOnly ParameterValues As String()
  Private ReadOnly target As Object
  Private ReadOnly method As Reflection.MethodInfo

  ''' <summary>
  ''' A parameter count of -1 takes the count of the method's parameters.
  ''' </summary>
  Public Sub New(ByVal name As String, ByVal target As Object, ByVal method As Reflection.MethodInfo, ByVal parameterCount As Integer)
    Me.Name = name
    Me.target = target
    Me.method = method
    ParameterValues = New String(If(parameterCount < 0, method.GetParameters().Length, parameterCount) - 1) {}
  End Sub

  Public Function Invoke() As String
    Return CStr(method.Invoke(target, CType(ParameterValues.Clone(), Object())))
  End Function

  ''' <summary>
  ''' A copy with argument values of its own, for one template rule.
  ''' </summary>
  Public Function Clone() As PluginCustomFunctionInfo
    Return New PluginCustomFunctionInfo(Name, target, method, ParameterValues.Length)
  End Function
End Class

Friend Delegate Sub CallbackEventHandler(ByVal notification As CallbackType, ByVal message As String)
Friend Delegate Sub EndFileSynchronisationDelegate(ByVal filename As String, ByVal success As Boolean, ByVal errorMessage As String)

' The entry points of a plug-in written as a native library.
<UnmanagedFunctionPointer(CallingConvention.StdCall, CharSet:=CharSet.Unicode)> Friend Delegate Sub CloseDelegate(ByVal reason As PluginCloseReason)
<UnmanagedFunctionPointer(CallingConvention.StdCall, CharSet:=CharSet.Unicode)> Friend Delegate Sub SaveSettingsDelegate()
<UnmanagedFunctionPointer(CallingConvention.StdCall, CharSet:=CharSet.Unicode)> Friend Delegate Sub ReceiveNotificationUnmanagedDelegate(ByVal sourceFileUrl As String, ByVal type As PluginNotifyType)
<UnmanagedFunctionPointer(CallingConvention.StdCall, CharSet:=CharSet.Unicode)> Friend Delegate Function ConfigureDelegate(ByVal panelHandle As IntPtr) As <MarshalAs(UnmanagedType.Bool)> Boolean
<UnmanagedFunctionPointer(CallingConvention.StdCall, CharSet:=CharSet.Unicode)> Friend Delegate Sub UninstallDelegate()
<UnmanagedFunctionPointer(CallingConvention.StdCall, CharSet:=CharSet.Unicode)> Friend Delegate Function GetProvidersUnmanagedDelegate() As IntPtr
<UnmanagedFunctionPointer(CallingConvention.StdCall, CharSet:=CharSet.Unicode)> Friend Delegate Function RetrieveArtworkUnmanagedDelegate(ByVal sourceFileUrl As String, ByVal artist As String, ByVal album As String, ByVal provider As String) As IntPtr
<UnmanagedFunctionPointer(CallingConvention.StdCall, CharSet:=CharSet.Unicode)> Friend Delegate Function RetrieveLyricsUnmanagedDelegate(ByVal sourceFileUrl As String, ByVal artist As String, ByVal trackTitle As String, ByVal album As String, <MarshalAs(UnmanagedType.Bool)> ByVal synchronisedPreferred As Boolean, ByVal provider As String) As IntPtr
