' Plays sounds on Windows CE through the native PlaySound call, either from a file path or from
' bytes read fully out of a stream. Play returns at once, while PlaySync waits for the sound to
' finish. For asynchronous playback from memory the byte array is pinned through a shared handle
' so the garbage collector cannot move it while native code reads it; that handle is only freed
' when the next asynchronous memory sound starts.
Imports System.Runtime.InteropServices

Public Class CFSound
    Private m_soundBytes As Byte()
    Private m_fileName As String
    ' The bytes that an asynchronous sound plays from, pinned until the next sound replaces it.
    Private Shared m_playing As GCHandle

    <DllImport("CoreDll.dll", EntryPoint:="PlaySound", ExactSpelling:=True, CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Shared Function WCE_PlaySound(<MarshalAs(UnmanagedType.VBByRefStr)> ByRef szSound As [String], ByVal hMod As IntPtr, ByVal flags As Integer) As Integer
    End Function

    <DllImport("CoreDll.dll", EntryPoint:="PlaySound", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Public Shared Function WCE_PlaySoundBytes(ByVal szSound As Byte(), ByVal hMod As IntPtr, ByVal flags As Integer) As Integer
    End Function

    Public Sub New(ByVal fileName As String)
        ' Set membervariable
        Me.m_fileName = fileName
    End Sub

    ''' <summary>
    ''' Loads the whole stream into memory up front; Read may return fewer bytes than asked, so the
    ''' loop continues until a read returns nothing or the reported Length is reached. The stream
    ''' must support Length.
    ''' </summary>
    Public Sub New(ByVal stream As IO.Stream)
        ReDim m_soundBytes(stream.Length)

        Dim count As Integer
        Dim offset As Integer = 0
        Do
            count = stream.Read(m_soundBytes, offset, CInt(stream.Length) - offset)
            offset += count
        Loop While count > 0 AndAlso offset < stream.Length
    End Sub

    Public Sub Play()
        ' A file path, set only by the path constructor, takes precedence over in-memory bytes.
        If m_fileName IsNot Nothing Then
            WCE_PlaySound(m_fileName, IntPtr.Zero, Flags.SND_ASYNC Or Flags.SND_FILENAME)
        Else
            ' The new array is pinned before playback starts and the old pin is released only
            ' afterwards, so the previous sound's bytes stay fixed until the new sound has been
            ' started.
            Dim previous As GCHandle = m_playing
            m_playing = GCHandle.Alloc(m_soundBytes, GCHandleType.Pinned)
            WCE_PlaySoundBytes(m_soundBytes, IntPtr.Zero, Flags.SND_ASYNC Or Flags.SND_MEMORY)
            If previous.IsAllocated Then previous.Free()
        End If
    End Sub

    Public Sub PlaySync()
        If m_fileName IsNot Nothing Then
            WCE_PlaySound(m_fileName, IntPtr.Zero, Flags.SND_SYNC Or Flags.SND_FILENAME)
        Else
            WCE_PlaySoundBytes(m_soundBytes, IntPtr.Zero, Flags.SND_SYNC Or Flags.SND_MEMORY)
        End If
    End Sub

    Private Enum Flags
        SND_SYNC = &H0
        SND_ASYNC = &H1
        SND_NODEFAULT = &H2
        SND_MEMORY = &H4
        SND_LOOP = &H8
        SND_NOSTOP = &H10
        SND_NOWAIT = &H2000
        SND_ALIAS = &H10000
        SND_ALIAS_ID = &H110000
        SND_FILENAME = &H20000
        SND_RESOURCE = &H40004
    End Enum
End Class
