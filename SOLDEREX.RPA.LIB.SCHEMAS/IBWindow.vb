' Borderless, transparent WPF window that draws its own chrome from a template and provides
' moving, resizing, minimizing, maximizing and closing by hand. OnApplyTemplate finds named
' template parts and wires their mouse and click events. Edge rectangles set a resize cursor and,
' on mouse down, send a Win32 size command through the window handle captured at
' SourceInitialized. A preview mouse-move handler resets the cursor to an arrow whenever the left
' button is up, so resize cursors show only over the edge rectangles.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Shapes
Imports System.Windows.Interop
Imports System.Runtime.InteropServices

Public Class IBWindow
    Inherits Window
    Implements System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' The values match the Win32 sizing-edge codes that ResizeWindow adds to SC_SIZE, so they must
    ''' not be renumbered; for example, BottomRight = 8 gives &amp;HF008.
    ''' </summary>
    Private Enum ResizeDirection
        Left = 1
        Right = 2
        Top = 3
        TopLeft = 4
        TopRight = 5
        Bottom = 6
        BottomLeft = 7
        BottomRight = 8
    End Enum
    <DllImport("user32.dll", CharSet:=CharSet.Auto)>
    Private Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal msg As UInteger, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
    End Function

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#Region "Declaration"
    ''' <summary>
    ''' These expose the Visibility of each chrome button to the template, and all three default to
    ''' Visible.
    ''' </summary>
    Public Shared ReadOnly MinimizeButtonProperty As DependencyProperty = DependencyProperty.Register("MinimizeButton", GetType(Visibility), GetType(IBWindow), New PropertyMetadata(Visibility.Visible))
    Public Shared ReadOnly MaximizeButtonProperty As DependencyProperty = DependencyProperty.Register("MaximizeButton", GetType(Visibility), GetType(IBWindow), New PropertyMetadata(Visibility.Visible))
    Public Shared ReadOnly CloseButtonProperty As DependencyProperty = DependencyProperty.Register("CloseButton", GetType(Visibility), GetType(IBWindow), New PropertyMetadata(Visibility.Visible))

    ''' <summary>
    ''' Holds the native window source. It stays Nothing until SourceInitialized fires, and
    ''' ResizeWindow needs it.
    ''' </summary>
    Private _hwndSource As HwndSource
    Public Property MinimizeButton As Visibility
        Get
            Return GetValue(MinimizeButtonProperty)
        End Get
        Set(value As Visibility)
            SetValue(MinimizeButtonProperty, value)
        End Set
    End Property
    Public Property MaximizeButton As Visibility
        Get
            Return GetValue(MaximizeButtonProperty)
        End Get
        Set(value As Visibility)
            SetValue(MaximizeButtonProperty, value)
        End Set
    End Property
    Public Property CloseButton As Visibility
        Get
            Return GetValue(CloseButtonProperty)
        End Get
        Set(value As Visibility)
            SetValue(CloseButtonProperty, value)
        End Set
    End Property
    Shared Sub New()
        Call FrameworkElement.DefaultStyleKeyProperty.OverrideMetadata(GetType(IBWindow), New FrameworkPropertyMetadata(GetType(IBWindow)))
    End Sub
    Public Sub New()
        ' WPF allows transparency only with WindowStyle None, and both must be set before the
        ' window is shown, which is why they are set in the constructor.
        AllowsTransparency = True
        WindowStyle = WindowStyle.None
        ' This preview event tunnels before the edge rectangles' MouseMove, so an edge can still
        ' replace the arrow set here while the pointer is over it.
        AddHandler PreviewMouseMove, AddressOf OnPreview_MouseMove
    End Sub
#End Region

#Region "Basic"
    Protected Sub OnPreview_MouseMove(sender As Object, e As System.Windows.Input.MouseEventArgs)
        Try
            If Input.Mouse.LeftButton <> Input.MouseButtonState.Pressed Then
                Me.Cursor = Cursors.Arrow
            End If
        Catch ex As Exception
        End Try
    End Sub
    Public Overrides Sub OnApplyTemplate()
        Try
            Dim minimizeButton As Button = TryCast(GetTemplateChild("minimizeButton"), Button)

            If minimizeButton IsNot Nothing Then
                ' Handlers are attached only to buttons that are visible when the template is
                ' applied. A button made visible later has no Click handler until the template is
                ' applied again.
                If minimizeButton.Visibility = Windows.Visibility.Visible Then
                    AddHandler minimizeButton.Click, AddressOf Me.MinimizeClick
                End If
            End If

            Dim restoreButton As Button = TryCast(GetTemplateChild("restoreButton"), Button)
            If restoreButton IsNot Nothing Then
                If restoreButton.Visibility = Windows.Visibility.Visible Then
                    AddHandler restoreButton.Click, AddressOf Me.RestoreClick
                End If

            End If


            Dim closeButton As Button = TryCast(GetTemplateChild("closeButton"), Button)

            If closeButton IsNot Nothing Then
                If closeButton.Visibility = Windows.Visibility.Visible Then
                    AddHandler closeButton.Click, AddressOf Me.CloseClick
                End If

            End If

            Dim moveRectangle As Grid = TryCast(GetTemplateChild("moveRectangle"), Grid)
            If moveRectangle IsNot Nothing Then
                AddHandler moveRectangle.PreviewMouseDown, AddressOf Me.moveRectangle_PreviewMouseDown
            End If

            Dim resizeGrid As Grid = TryCast(GetTemplateChild("resizeGrid"), Grid)
            If resizeGrid IsNot Nothing Then
                ' Only direct Rectangle children are wired, and their Name values must match the
                ' cases in the two ResizeRectangle handlers.
                For Each child As UIElement In resizeGrid.Children
                    Dim rectangle As Rectangle = TryCast(child, Rectangle)
                    If rectangle IsNot Nothing Then
                        AddHandler rectangle.PreviewMouseDown, AddressOf ResizeRectangle_PreviewMouseDown
                        AddHandler rectangle.MouseMove, AddressOf ResizeRectangle_MouseMove
                    End If
                Next
            End If

            MyBase.OnApplyTemplate()
        Catch ex As Exception
        End Try
    End Sub
    Private Sub moveRectangle_PreviewMouseDown(sender As Object, e As Input.MouseButtonEventArgs)

        Try
            ' DragMove throws unless the left button is down, so pressing another button on the
            ' move area does nothing.
            If Input.Mouse.LeftButton = Input.MouseButtonState.Pressed Then
                DragMove()
            End If
        Catch ex As Exception
        End Try

    End Sub
    Protected Sub ResizeRectangle_MouseMove(sender As Object, e As Input.MouseEventArgs)
        Try
            ' A name outside the listed cases leaves the cursor unchanged.
            Select Case (TryCast(sender, Rectangle).Name)
                Case "top"
                    Cursor = Cursors.SizeNS
                Case "bottom"
                    Cursor = Cursors.SizeNS
                Case "left"
                    Cursor = Cursors.SizeWE
                Case "right"
                    Cursor = Cursors.SizeWE
                Case "topLeft"
                    Cursor = Cursors.SizeNWSE
                Case "topRight"
                    Cursor = Cursors.SizeNESW
                Case "bottomLeft"
                    Cursor = Cursors.SizeNESW
                Case "bottomRight"
                    Cursor = Cursors.SizeNWSE
            End Select
        Catch ex As Exception
        End Try
    End Sub
    Protected Sub ResizeRectangle_PreviewMouseDown(sender As Object, e As Input.MouseButtonEventArgs)
        Try
            ' The cursor is set first, then the system sizing loop starts for the matching edge.
            Select Case (TryCast(sender, Rectangle).Name)
                Case "top"
                    Cursor = Cursors.SizeNS
                    ResizeWindow(ResizeDirection.Top)
                Case "bottom"
                    Cursor = Cursors.SizeNS
                    ResizeWindow(ResizeDirection.Bottom)
                Case "left"
                    Cursor = Cursors.SizeWE
                    ResizeWindow(ResizeDirection.Left)
                Case "right"
                    Cursor = Cursors.SizeWE
                    ResizeWindow(ResizeDirection.Right)
                Case "topLeft"
                    Cursor = Cursors.SizeNWSE
                    ResizeWindow(ResizeDirection.TopLeft)
                Case "topRight"
                    Cursor = Cursors.SizeNESW
                    ResizeWindow(ResizeDirection.TopRight)
                Case "bottomLeft"
                    Cursor = Cursors.SizeNESW
                    ResizeWindow(ResizeDirection.BottomLeft)
                Case "bottomRight"
                    Cursor = Cursors.SizeNWSE
                    ResizeWindow(ResizeDirection.BottomRight)
            End Select
        Catch ex As Exception
        End Try
    End Sub
    Private Sub ResizeWindow(direction As ResizeDirection)
        Const WM_SYSCOMMAND As UInteger = &H112UI
        Const SC_SIZE As Integer = &HF000
        ' SC_SIZE plus the edge code tells Windows which edge to drag; for example, Bottom = 6
        ' sends &HF006. Windows then runs the mouse-driven sizing itself, and this only works
        ' after _hwndSource has been set.
        SendMessage(_hwndSource.Handle, WM_SYSCOMMAND, New IntPtr(SC_SIZE + direction), IntPtr.Zero)
    End Sub
    Protected Overrides Sub OnInitialized(e As EventArgs)
        ' The handler is subscribed here because the native handle exists only once
        ' SourceInitialized fires, which happens after OnInitialized.
        AddHandler SourceInitialized, AddressOf Me.OnSource_Initialized
        MyBase.OnInitialized(e)
    End Sub
    Private Sub OnSource_Initialized(ByVal sender As Object, ByVal e As EventArgs)
        _hwndSource = CType(PresentationSource.FromVisual(Me), HwndSource)
    End Sub
    Protected Sub MinimizeClick(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Me.WindowState = WindowState.Minimized
    End Sub
    Protected Sub RestoreClick(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' Acts as a toggle: Normal becomes Maximized, while Maximized or Minimized both return to
        ' Normal.
        If Me.WindowState = WindowState.Normal Then
            Me.WindowState = WindowState.Maximized
        Else
            Me.WindowState = WindowState.Normal
        End If
    End Sub
    Protected Sub CloseClick(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Me.Close()
    End Sub
#End Region

End Class
