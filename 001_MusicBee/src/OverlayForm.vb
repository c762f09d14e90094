' Provides a borderless, non-taskbar form for overlays that show on top of an owner without taking
' focus. The constructor sets the style flags, and CreateParams adds the no-activate and
' drop-shadow window styles when the window handle is created. WndProc refuses activation on mouse
' clicks while _noActivateStyle is set. Subclasses do all painting, because background erasing is
' turned off.
Imports System.Windows.Forms

Friend Class OverlayForm
    Inherits Form

    ''' <summary>
    ''' This flag is read both when the handle is created, for the extended style, and on every
    ''' WM_MOUSEACTIVATE. Changing it after the handle exists only affects the mouse handling.
    ''' </summary>
    Protected _noActivateStyle As Boolean = True
    Private ReadOnly _dropShadow As Boolean
    Protected Shared _isLegacyMode As Boolean = False

    Public Sub New()
        Me.New(True)
    End Sub

    Public Sub New(ByVal dropShadow As Boolean)
        MyBase.New()
        ' With Opaque and AllPaintingInWmPaint set, and OnPaintBackground empty, nothing clears
        ' the background, so OnPaint has to fill the whole client area.
        Me.SetStyle(ControlStyles.UserPaint Or ControlStyles.Opaque Or ControlStyles.AllPaintingInWmPaint, True)
        Me.SetStyle(ControlStyles.Selectable, False)
        Me._dropShadow = dropShadow

        Me.FormBorderStyle = FormBorderStyle.None
        Me.ShowInTaskbar = False

        Me.TabStop = False
        Me.StartPosition = FormStartPosition.Manual
    End Sub


    Protected Overrides ReadOnly Property CreateParams As CreateParams
        Get
            Dim cp As CreateParams = MyBase.CreateParams
            If Me._noActivateStyle Then
                cp.ExStyle = cp.ExStyle Or &H8000000 'WS_EX_NOACTIVATE
            End If
            If Me._dropShadow Then
                cp.ClassStyle = cp.ClassStyle Or &H20000 'CS_DROPSHADOW
            End If
            Return cp
        End Get
    End Property

    ''' <summary>
    ''' The minimum is 1x1 so overlays can be sized down to very small strips.
    ''' </summary>
    Protected Overrides ReadOnly Property DefaultMinimumSize As Size
        Get
            Return New Size(1, 1)
        End Get
    End Property

    Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
        Get
            Return True
        End Get
    End Property


    Public Overridable Sub ShowOwned(ByVal ownerForm As Form)
        ' The owner is set before Show so the overlay stays above its owner and is hidden along
        ' with it.
        Me.Owner = ownerForm
        MyBase.Show()

        Win32.BringToFrontWithoutActivation(Me)
    End Sub


    Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)

    End Sub

    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        If m.Msg = &H21 AndAlso Me._noActivateStyle Then 'WM_MOUSEACTIVATE
            m.Result = New IntPtr(3) 'MA_NOACTIVATE
            Return

        End If
        MyBase.WndProc(m)

    End Sub

End Class
