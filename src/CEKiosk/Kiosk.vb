' Turns a Windows CE form into a full-screen kiosk. Start hides and disables the taskbar,
' maximises the form, stretches its native window over the primary screen and adds a small button
' that toggles the soft input panel. The native handle comes lazily from Hwnd, which briefly takes
' mouse capture, and is cached for later calls. Stop only brings the taskbar back; the control
' box, window state and button stay as Start left them.
Imports System.Runtime.InteropServices
Imports System

Namespace CEKiosk
Public Class Kiosk
    Private _mainForm As Form
    ''' <summary>
    ''' Zero until Hwnd first runs; from then on it holds the cached form handle.
    ''' </summary>
    Private _hwnd As IntPtr = IntPtr.Zero

    ' http://msdn.microsoft.com/en-us/library/aa453244.aspx

    ' Define local constants
    Private Const SIPF_OFF As Integer = &H0
    Private Const SIPF_ON As Integer = &H1
    Private Const HWND_TOPMOST As Integer = -1
    Private Const SWP_SHOWWINDOW As Integer = &H40
    Private Const SW_HIDE As Integer = &H0
    Private Const SW_SHOW As Integer = &H1

    ' Associate P/Invoke to corresponding dll functions
    <DllImport("coredll.dll")> _
    Private Shared Function SetWindowPos(ByVal hwnd As IntPtr, _
                      ByVal hwnd2 As Integer, _
                      ByVal x As Integer, _
                      ByVal y As Integer, _
                      ByVal cx As Integer, _
                      ByVal cy As Integer, _
                      ByVal uFlags As Integer) As Boolean
    End Function


    <DllImport("coredll.dll")> _
    Private Shared Function FindWindow(ByVal lpClassName As String, _
    ByVal lpWindowName As String) As IntPtr
    End Function

    <DllImport("coredll.dll")> _
    Private Shared Function GetCapture() As IntPtr
    End Function

    <DllImport("coredll.dll")> _
    Private Shared Function ShowWindow(ByVal hWnd As IntPtr, _
    ByVal visible As Integer) As IntPtr
    End Function

    <DllImport("coredll.dll")> _
    Private Shared Function EnableWindow(ByVal hWnd As IntPtr, _
    ByVal enabled As Boolean) As Boolean
    End Function

    <DllImport("coredll.dll")> _
    Private Shared Sub SipShowIM(ByVal dwFlag As Integer)

    End Sub

    <DllImport("coredll.dll")> _
    Private Shared Function SipGetInfo(ByVal info As SIPINFO) As Boolean
    End Function

    ' Expose private membervariable
    Private ReadOnly Property Hwnd() As IntPtr
        Get
            ' Capture is held just long enough for GetCapture to report the window that owns it,
            ' which is the form, and is released at once so mouse input is unchanged afterwards.
            If _hwnd.Equals(IntPtr.Zero) Then
                ' Capture the MouseCapture window. Everything
                ' else will be ignored.
                _mainForm.Capture = True
                _hwnd = GetCapture()
                _mainForm.Capture = False
            End If
            Return _hwnd
        End Get
    End Property

    Public Sub New(ByVal mainForm As Form)
        ' The form is required up front because every later instance member dereferences it.
        If mainForm Is Nothing Then
            Throw New ArgumentNullException()
        End If

        Me._mainForm = mainForm
    End Sub

    Public Sub Start()
        ' Disables and makes the toolbar invisable
        _mainForm.ControlBox = False
        EnableToolbar(False)

        ' Set the form to fullscreen window state
        _mainForm.WindowState = FormWindowState.Maximized

        ' And set the form to top in z-order
        SetWindowPos(Hwnd, 0, 0, 0, Screen.PrimaryScreen.Bounds.Width, Screen.PrimaryScreen.Bounds.Height, SWP_SHOWWINDOW)

        ' This will add a button to form to enable/disable SIP
        Dim sip As Button = New Button
        sip.Width = 40
        sip.Height = 20
        sip.Text = "SIP"
        AddHandler sip.Click, AddressOf sip_Click

        ' Anchors the button 2 pixels from the bottom-right corner of the client area; with a 240
        ' by 294 client area and the 40 by 20 button it lands at (198, 272). The position is
        ' computed once, after maximising, and does not follow later resizes.
        sip.Location = New Point(_mainForm.ClientRectangle.Width - sip.Width - 2, _
                                  _mainForm.ClientRectangle.Height - sip.Height - 2)
        _mainForm.Controls.Add(sip)
        sip.BringToFront()


    End Sub

    ''' <summary>
    ''' Undoes only the taskbar change made by Start.
    ''' </summary>
    Public Sub [Stop]()
        EnableToolbar(True)
    End Sub

    Public Shared Sub EnableToolbar(ByVal enabled As Boolean)
        ' The taskbar is looked up by its window class on every call, so nothing is kept between
        ' Start and Stop; if no such window exists the method does nothing.
        Dim taskbar As IntPtr = FindWindow("HHTaskBar", Nothing)

        If taskbar.Equals(IntPtr.Zero) Then Return

        If enabled Then
            ShowWindow(taskbar, SW_SHOW)
        Else
            ShowWindow(taskbar, SW_HIDE)
        End If
        ' Disabling as well as hiding keeps the taskbar from taking input while it is out of
        ' sight.
        EnableWindow(taskbar, enabled)
    End Sub

    Public Sub ShowSIP(ByVal value As Boolean)
        If value Then
            SipShowIM(SIPF_ON)
        Else
            SipShowIM(SIPF_OFF)
        End If
    End Sub

    Private Sub sip_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim info As New SIPINFO
        SipGetInfo(info)
        ' SipGetInfo fills fdwFlags with the panel's current state; when the SIPF_ON bit is set
        ' the panel is showing and gets hidden, otherwise it is shown, so each click flips it.
        ShowSIP(Not ((info.fdwFlags And SIPF_ON) = SIPF_ON))
    End Sub

    <StructLayout(LayoutKind.Sequential)> _
    Private Class SIPINFO
        Public cbSize As Integer
        Public fdwFlags As Integer
        Public rcVisibleDesktop As RECT
        Public rcSipRect As RECT
        Public dwImDataSize As Integer
        Public pvImData As Integer

        Public Sub New()
            ' cbSize must hold the structure's marshalled size before SipGetInfo is called;
            ' Marshal.SizeOf counts the four integers and both RECTs.
            cbSize = Marshal.SizeOf(GetType(SIPINFO))
        End Sub
    End Class

    Private Structure RECT
        Public left As Integer
        Public top As Integer
        Public right As Integer
        Public bottom As Integer
    End Structure
End Class
End Namespace
