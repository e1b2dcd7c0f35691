''' <summary>
''' Plays WAV sound on Windows CE through CoreDll's PlaySound, taking it from either a file path or
''' bytes read from a stream. The path constructor sets m_filename, while the stream constructor
''' fills m_soundbytes and leaves m_filename Nothing, which is how Play picks the source. The module
''' alongside declares process and window imports and runs Form1.
''' </summary>
Public Class SoundClass

    Dim m_filename As String
    Dim m_soundbytes As Byte()

    Public Const SND_SYNC = &H0 '  play synchronously (default) 
    Public Const SND_ASYNC = &H1 '  play asynchronously 
    Public Const SND_FILENAME = &H20000 '  name is a file name 
    Public Const SND_RESOURCE = &H40004 '  name is a resource name or atom 
    Public Const SND_MEMORY = &H4 '  lpszSoundName points to a memory file

    Public Declare Function WCE_PlaySound Lib "CoreDll.dll" Alias "PlaySound" (ByVal szSound As String, ByVal hMod As IntPtr, ByVal flags As Integer) As Integer
    Public Declare Function WCE_PlaySoundBytes Lib "CoreDll.dll" Alias "PlaySound" (ByVal szSound() As Byte, ByVal hMod As IntPtr, ByVal flags As Integer) As Integer

    Public Sub New(ByVal fileName As String)
        m_filename = fileName
        ' When the path does not exist, the first .wav file listed in \Windows is used instead,
        ' and files(0) throws if there is none.
        If System.IO.File.Exists(fileName) = False Then
            Dim dirs As String() = System.IO.Directory.GetDirectories("\", "*")
            Dim files As String() = System.IO.Directory.GetFiles("\Windows", "*.wav")
            m_filename = files(0)
        End If
    End Sub

    Public Sub New(ByVal stream As IO.Stream)
        ReDim m_soundbytes(CInt(stream.Length))
        stream.Read(m_soundbytes, 0, CInt(stream.Length))
    End Sub

    Public Sub Play()
        If Not m_filename Is Nothing Then
            ' SND_ASYNC lets the call return without waiting for the sound to end, and Nothing is
            ' passed as the module handle.
            WCE_PlaySound(m_filename & Chr(0), Nothing, SND_FILENAME Or SND_ASYNC)
        Else
            WCE_PlaySoundBytes(m_soundbytes, Nothing, SND_ASYNC Or SND_MEMORY)
        End If
    End Sub

End Class

<Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Sequential)>
Public Class ProcessInfo
        Public hProcess              As IntPtr
        Public hThread               As IntPtr
        Public ProcessId             As Integer
        Public ThreadId              As Integer

End Class
Module Module1
    Public Declare Function SetForegroundWindow Lib "coredll.dll" (ByVal hwnd As Integer) As Boolean
    Public Declare Function FindWindowW Lib "coredll.dll" (ByVal className() As Char, ByVal WindowsName As String) As Integer
    Public Declare Function CreateProcess Lib "CoreDll.dll" (ByVal imageName As String, ByVal cmdLine As String, ByVal lpProcessAttributes As IntPtr, ByVal lpThreadAttributes As IntPtr, ByVal boolInheritHandles As Integer, ByVal dwCreationFlags As Integer, ByVal lpEnvironment As IntPtr, ByVal lpszCurrentDir As IntPtr, ByVal si() As Byte, ByVal pi As ProcessInfo) As Integer

    Sub Main()
        Application.Run(New Form1)
    End Sub

    ''' <summary>
    ''' Calls the ten-argument import with no attributes, flags, environment or directory, plus a
    ''' zeroed 129-byte startup buffer. A ProcessInfo from the caller gets filled in, but when pi is
    ''' Nothing a local one is filled and then dropped. Returns False when the native call returns
    ''' 0.
    ''' </summary>
    Public Function CreateProcess(ByVal ExeName As String, ByVal CmdLine As String, ByVal pi As ProcessInfo) As Boolean
        Dim rv As Integer

        If pi Is Nothing Then pi = New ProcessInfo
        Dim si(128) As Byte

        rv = CreateProcess(ExeName, CmdLine, IntPtr.Zero, IntPtr.Zero, _
        0, 0, IntPtr.Zero, IntPtr.Zero, si, pi)

        If 0 = rv Then
            Return False
        End If

        Return True
    End Function

End Module
''' <summary>The program's main window, which Sub Main runs.</summary>
Public Class Form1
    Inherits Form

    Public Sub New()
        Text = "MeterMinder"
    End Sub

End Class
