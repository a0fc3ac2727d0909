Imports System.IO
Imports System.IO.MemoryMappedFiles

Namespace Pribevel

  ''' <summary>
  ''' The suite's slots: a Single and a text for every slot number from 0 to 999, shared live with
  ''' the suite's other programs through a map over one file in the temp folder. Values come first,
  ''' 4 bytes each; then the texts, each a 2-byte length and up to 255 UTF-16 characters.
  ''' </summary>
  Module Slots
    Friend Const MaxSlot As Integer = 999
    Private Const TextChars As Integer = 255
    Private Const TextBytes As Integer = 2 + TextChars * 2
    Private Const TextsOffset As Long = (MaxSlot + 1) * 4
    Private Const MapSize As Long = TextsOffset + (MaxSlot + 1) * TextBytes

    Private Accessor As MemoryMappedViewAccessor
    Private ReadOnly AccessorLock As New Object

    Private Function View() As MemoryMappedViewAccessor
      SyncLock AccessorLock
        If Accessor Is Nothing Then
          ' A named map is not shared between processes under Mono; a map over a file opened with
          ' FileShare.ReadWrite is, there and on Windows alike.
          Dim FileName As String = Path.Combine(Path.GetTempPath(), "Pribevel_Slots.bin")
          Dim fs As New FileStream(FileName, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite)
          If fs.Length < MapSize Then fs.SetLength(MapSize)
          Dim map As MemoryMappedFile = MemoryMappedFile.CreateFromFile(fs, Nothing, MapSize, MemoryMappedFileAccess.ReadWrite, Nothing, HandleInheritability.None, False)
          Accessor = map.CreateViewAccessor(0, MapSize)
        End If
        Return Accessor
      End SyncLock
    End Function

    Friend Function ReadSlot(ByVal Slot As Integer) As Single
      If Slot < 0 Or Slot > MaxSlot Then Return 0
      Return View.ReadSingle(Slot * 4L)
    End Function

    Friend Function ReadSlot_NoNan(ByVal Slot As Integer) As Single
      Dim v As Single = ReadSlot(Slot)
      If Single.IsNaN(v) Then Return 0
      Return v
    End Function

    Friend Sub WriteSlot(ByVal Slot As Integer, ByVal Value As Single)
      If Slot < 0 Or Slot > MaxSlot Then Return
      View.Write(Slot * 4L, Value)
    End Sub

    Friend Function ReadString(ByVal Slot As Integer) As String
      If Slot < 0 Or Slot > MaxSlot Then Return ""
      Dim pos As Long = TextsOffset + Slot * CLng(TextBytes)
      Dim n As Integer = Math.Min(Math.Max(CInt(View.ReadInt16(pos)), 0), TextChars)
      Dim chars(n - 1) As Char
      View.ReadArray(pos + 2, chars, 0, n)
      Return New String(chars)
    End Function

    Friend Sub WriteString(ByVal Slot As Integer, ByVal Text As String)
      If Slot < 0 Or Slot > MaxSlot Then Return
      If Text Is Nothing Then Text = ""
      ' Longer texts are cut to what a slot holds.
      If Text.Length > TextChars Then Text = Text.Substring(0, TextChars)
      Dim pos As Long = TextsOffset + Slot * CLng(TextBytes)
      View.Write(pos, CShort(0))
      View.WriteArray(pos + 2, Text.ToCharArray, 0, Text.Length)
      View.Write(pos, CShort(Text.Length))
    End Sub

  End Module

End Namespace
