''' <summary>
''' Plays WAV sounds asynchronously, choosing the Windows CE or desktop entry point at run time.
''' </summary>
Public Class Sound

    Private Declare Function PlaySoundCE Lib "coredll.dll" Alias "PlaySoundW" (ByVal lpszName As String, ByVal hModule As Integer, ByVal dwFlags As Integer) As Integer
    Private Declare Function PlaySoundNT Lib "winmm.dll" Alias "PlaySoundA" (ByVal lpszName As String, ByVal hModule As Integer, ByVal dwFlags As Integer) As Integer
    Private Declare Function PlaySoundBytesCE Lib "CoreDll.dll" Alias "PlaySound" (ByVal szSound As [Byte](), ByVal hModule As IntPtr, ByVal dwFlags As Integer) As Integer
    Private Declare Function PlaySoundBytesNT Lib "winmm.dll" Alias "PlaySound" (ByVal szSound As [Byte](), ByVal hModule As IntPtr, ByVal dwFlags As Integer) As Integer

    Const SND_SYNC As Integer = &H0         ' play synchronously (default) 
    Const SND_ASYNC As Integer = &H1        ' play asynchronously 
    Const SND_NODEFAULT As Integer = &H2    ' don't use default sound 
    Const SND_MEMORY As Integer = &H4       ' lpszSoundName points to a memory file
    Const SND_LOOP As Integer = &H8         ' loop the sound until next sndPlaySound 
    Const SND_NOSTOP As Integer = &H10      ' don't stop any currently playing sound 

    ' The asynchronous playback reads the WAV bytes after Play returns, so they stay pinned until
    ' a later call has stopped their sound.
    Private Shared m_hPlaying, m_hStopped As System.Runtime.InteropServices.GCHandle


    ''' <summary>
    ''' Declared without a return type, so it returns Object holding the API's integer result.
    ''' </summary>
    Public Shared Function Play(ByVal FileName As String)
        If Environment.OSVersion.Platform = PlatformID.WinCE Then
            Return PlaySoundCE(FileName, 0, SND_ASYNC)
        Else
            Return PlaySoundNT(FileName, 0, SND_ASYNC)
        End If

    End Function

    ''' <summary>
    ''' SND_MEMORY means the array must hold a complete WAV file image, not a file name.
    ''' </summary>
    Public Shared Function Play(ByRef btBytes As [Byte]()) As Object
        If m_hStopped.IsAllocated Then m_hStopped.Free()
        m_hStopped = m_hPlaying
        m_hPlaying = System.Runtime.InteropServices.GCHandle.Alloc(btBytes, System.Runtime.InteropServices.GCHandleType.Pinned)
        If Environment.OSVersion.Platform = PlatformID.WinCE Then

            ' No module handle is passed, since the sound is not a resource.
            Return PlaySoundBytesCE(btBytes, IntPtr.Zero, SND_MEMORY Or SND_ASYNC)

        Else
            Return PlaySoundBytesNT(btBytes, IntPtr.Zero, SND_MEMORY Or SND_ASYNC)

        End If
    End Function


End Class
