' Stand-in for the GRV11 wrapper's GR: a GLX context on a control's X11 window, with the GL calls
' that the program makes handed on to the machine's libGL.
Public Class GR
    Public Const GL_QUADS As Integer = &H7
    Public Const GL_MODELVIEW As Integer = &H1700
    Public Const GL_PROJECTION As Integer = &H1701
    Public Const GL_COLOR_BUFFER_BIT As Integer = &H4000
    Public Const GL_TEXTURE_2D As Integer = &HDE1
    Public Const GL_BLEND As Integer = &HBE2
    Public Const GL_SRC_ALPHA As Integer = &H302
    Public Const GL_ONE_MINUS_SRC_ALPHA As Integer = &H303

    Private Const GL_LIB As String = "libGL.so.1"
    Private Const GLX_RGBA As Integer = 4
    Private Const GLX_DOUBLEBUFFER As Integer = 5

    <DllImport("libX11.so.6")> Private Shared Function XOpenDisplay(ByVal name As IntPtr) As IntPtr
    End Function
    <DllImport("libX11.so.6")> Private Shared Function XDefaultScreen(ByVal display As IntPtr) As Integer
    End Function
    <DllImport(GL_LIB)> Private Shared Function glXChooseVisual(ByVal display As IntPtr, ByVal screen As Integer, ByVal attributes As Integer()) As IntPtr
    End Function
    <DllImport(GL_LIB)> Private Shared Function glXCreateContext(ByVal display As IntPtr, ByVal visual As IntPtr, ByVal share As IntPtr, ByVal direct As Boolean) As IntPtr
    End Function
    <DllImport(GL_LIB)> Private Shared Function glXMakeCurrent(ByVal display As IntPtr, ByVal drawable As IntPtr, ByVal context As IntPtr) As Boolean
    End Function
    <DllImport(GL_LIB)> Private Shared Sub glXSwapBuffers(ByVal display As IntPtr, ByVal drawable As IntPtr)
    End Sub

    <DllImport(GL_LIB, EntryPoint:="glBegin")> Private Shared Sub gl_Begin(ByVal mode As Integer)
    End Sub
    <DllImport(GL_LIB, EntryPoint:="glEnd")> Private Shared Sub gl_End()
    End Sub
    <DllImport(GL_LIB, EntryPoint:="glTexCoord2f")> Private Shared Sub gl_TexCoord2f(ByVal s As Single, ByVal t As Single)
    End Sub
    <DllImport(GL_LIB, EntryPoint:="glVertex3f")> Private Shared Sub gl_Vertex3f(ByVal x As Single, ByVal y As Single, ByVal z As Single)
    End Sub
    <DllImport(GL_LIB, EntryPoint:="glColor4f")> Private Shared Sub gl_Color4f(ByVal r As Single, ByVal g As Single, ByVal b As Single, ByVal a As Single)
    End Sub
    <DllImport(GL_LIB, EntryPoint:="glMatrixMode")> Private Shared Sub gl_MatrixMode(ByVal mode As Integer)
    End Sub
    <DllImport(GL_LIB, EntryPoint:="glLoadIdentity")> Private Shared Sub gl_LoadIdentity()
    End Sub
    <DllImport(GL_LIB, EntryPoint:="glScalef")> Private Shared Sub gl_Scalef(ByVal x As Single, ByVal y As Single, ByVal z As Single)
    End Sub
    <DllImport(GL_LIB, EntryPoint:="glTranslatef")> Private Shared Sub gl_Translatef(ByVal x As Single, ByVal y As Single, ByVal z As Single)
    End Sub
    <DllImport(GL_LIB, EntryPoint:="glFrustum")> Private Shared Sub gl_Frustum(ByVal left As Double, ByVal right As Double, ByVal bottom As Double, ByVal top As Double, ByVal near As Double, ByVal far As Double)
    End Sub
    <DllImport(GL_LIB, EntryPoint:="glPushMatrix")> Private Shared Sub gl_PushMatrix()
    End Sub
    <DllImport(GL_LIB, EntryPoint:="glPopMatrix")> Private Shared Sub gl_PopMatrix()
    End Sub
    <DllImport(GL_LIB, EntryPoint:="glClearColor")> Private Shared Sub gl_ClearColor(ByVal r As Single, ByVal g As Single, ByVal b As Single, ByVal a As Single)
    End Sub
    <DllImport(GL_LIB, EntryPoint:="glClear")> Private Shared Sub gl_Clear(ByVal mask As Integer)
    End Sub
    <DllImport(GL_LIB, EntryPoint:="glEnable")> Private Shared Sub gl_Enable(ByVal cap As Integer)
    End Sub
    <DllImport(GL_LIB, EntryPoint:="glDisable")> Private Shared Sub gl_Disable(ByVal cap As Integer)
    End Sub
    <DllImport(GL_LIB, EntryPoint:="glBlendFunc")> Private Shared Sub gl_BlendFunc(ByVal source As Integer, ByVal destination As Integer)
    End Sub
    <DllImport(GL_LIB, EntryPoint:="glViewport")> Private Shared Sub gl_Viewport(ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer)
    End Sub

    Private display As IntPtr
    Private window As IntPtr

    ''' <summary>
    ''' Creates a double-buffered RGBA context on the control's window and makes it current on the
    ''' calling thread, which must be the one that draws.
    ''' </summary>
    Public Sub New(ByVal control As System.Windows.Forms.Control)
        display = XOpenDisplay(IntPtr.Zero)
        If display = IntPtr.Zero Then Throw New Exception("GR: no X display")
        window = control.Handle
        Dim visual As IntPtr = glXChooseVisual(display, XDefaultScreen(display), New Integer() {GLX_RGBA, GLX_DOUBLEBUFFER, 0})
        If visual = IntPtr.Zero Then Throw New Exception("GR: no RGBA double-buffered visual")
        Dim context As IntPtr = glXCreateContext(display, visual, IntPtr.Zero, True)
        If Not glXMakeCurrent(display, window, context) Then Throw New Exception("GR: glXMakeCurrent failed")
        gl_Viewport(0, 0, control.ClientSize.Width, control.ClientSize.Height)
    End Sub

    Public Sub SwapBuffers()
        glXSwapBuffers(display, window)
    End Sub

    Public Sub glBegin(ByVal mode As Integer)
        gl_Begin(mode)
    End Sub

    Public Sub glEnd()
        gl_End()
    End Sub

    Public Sub glTexCoord2f(ByVal s As Single, ByVal t As Single)
        gl_TexCoord2f(s, t)
    End Sub

    Public Sub glVertex3f(ByVal x As Single, ByVal y As Single, ByVal z As Single)
        gl_Vertex3f(x, y, z)
    End Sub

    Public Sub glColor3f(ByVal r As Single, ByVal g As Single, ByVal b As Single)
        gl_Color4f(r, g, b, 1)
    End Sub

    Public Sub glColor4f(ByVal r As Single, ByVal g As Single, ByVal b As Single, ByVal a As Single)
        gl_Color4f(r, g, b, a)
    End Sub

    Public Sub glMatrixMode(ByVal mode As Integer)
        gl_MatrixMode(mode)
    End Sub

    Public Sub glLoadIdentity()
        gl_LoadIdentity()
    End Sub

    Public Sub glScalef(ByVal x As Single, ByVal y As Single, ByVal z As Single)
        gl_Scalef(x, y, z)
    End Sub

    Public Sub glTranslatef(ByVal x As Single, ByVal y As Single, ByVal z As Single)
        gl_Translatef(x, y, z)
    End Sub

    Public Sub glPushMatrix()
        gl_PushMatrix()
    End Sub

    Public Sub glPopMatrix()
        gl_PopMatrix()
    End Sub

    Public Sub glClearColor(ByVal r As Single, ByVal g As Single, ByVal b As Single, ByVal a As Single)
        gl_ClearColor(r, g, b, a)
    End Sub

    Public Sub glClear(ByVal mask As Integer)
        gl_Clear(mask)
    End Sub

    Public Sub glEnable(ByVal cap As Integer)
        gl_Enable(cap)
    End Sub

    Public Sub glDisable(ByVal cap As Integer)
        gl_Disable(cap)
    End Sub

    Public Sub glBlendFunc(ByVal source As Integer, ByVal destination As Integer)
        gl_BlendFunc(source, destination)
    End Sub

    ''' <summary>
    ''' The frustum that GLU builds from the vertical field of view in degrees.
    ''' </summary>
    Public Sub gluPerspective(ByVal fovy As Double, ByVal aspect As Double, ByVal zNear As Double, ByVal zFar As Double)
        Dim ymax As Double = zNear * Math.Tan(fovy * Math.PI / 360)
        gl_Frustum(-ymax * aspect, ymax * aspect, -ymax, ymax, zNear, zFar)
    End Sub
End Class
