''' <summary>
''' Copies every slice of a disk image that starts at a fixed 8-byte signature into numbered files.
''' Form1_Load checks that an image path was given, calls extract and exits. extract reads the whole
''' file into the shared CFW object and scans it in 16-byte steps, testing the bytes three past each
''' step. Each match is written from that point to the end of the image. extract then calls destroy
''' to wipe the buffer.
''' </summary>
Public Class Form1
    Public CFW As New Firmware
    Public Class Firmware
        Public fwname As String
        Public type As String
        Public cid As String
        Public platform As String
        Public size As ULong
        Public buffer() As Byte
        Public blocks_count As Integer
        Public base_offset As Integer
        Public header_version As Integer
        Public offset As String
        Public color As String
        ''' <summary>
        ''' No parameter is named offset, so that line assigns the field to itself and it keeps its
        ''' current value.
        ''' </summary>
        Public Sub New(Optional ByVal fwname As String = "", Optional ByVal header_version As Integer = Nothing, Optional ByVal type As String = "", Optional ByVal cid As String = "", Optional ByVal blocks_count As Integer = -1, Optional ByVal platform As String = "", Optional ByVal base_offset As Integer = Nothing, Optional ByVal size As ULong = Nothing, Optional ByVal color As String = "", Optional ByVal buffer() As Byte = Nothing)
            With Me
                .header_version = header_version
                .fwname = fwname
                .type = type
                .cid = cid
                .offset = offset
                .blocks_count = blocks_count
                .platform = platform
                .base_offset = base_offset
                .size = size
                .buffer = buffer
                .color = color
            End With
        End Sub
        ''' <summary>
        ''' The bytes are zeroed before the array is replaced with an empty one. The size check
        ''' skips Array.Clear when no image was loaded, because clearing a Nothing buffer throws.
        ''' </summary>
        Public Sub destroy()
            With Me
                .offset = ""
                .fwname = ""
                .type = ""
                .cid = ""
                .blocks_count = -1
                .platform = ""
                .base_offset = Nothing
                If .size > 0 Then
                    Array.Clear(.buffer, 0, CInt(.size))
                End If
                ReDim .buffer(-1)
                .size = Nothing
            End With
        End Sub
    End Class
    Sub extract(ByVal command_ As String)
        Dim stream As IO.FileStream
        Dim filename_ As String
        Dim fullfilename_ As String
        ' Stripping quotes lets a quoted path that contains spaces open.
        fullfilename_ = command_.Replace("""", "")
        filename_ = fullfilename_.Substring(command_.LastIndexOf("\") + 1)
        stream = New IO.FileStream(fullfilename_, IO.FileMode.Open, IO.FileAccess.Read)
        ' size drives the scan bounds and the clearing in destroy.
        CFW.size = CULng(stream.Length)
        ReDim CFW.buffer(CInt(stream.Length))
        stream.Read(CFW.buffer, 0, CInt(stream.Length))
        stream.Close()

        Dim trying As String
        ' Candidate starts are multiples of 16, and the signature sits three bytes past each one.
        Dim offset_FAT16_1 As Integer = &H10
        Dim stream_ As IO.FileStream = Nothing
        If Not IO.Directory.Exists(Application.StartupPath & "\result") Then
            IO.Directory.CreateDirectory(Application.StartupPath & "\result")
        End If


        ' Starting at -1 gives the first output file the suffix 0.
        Dim m As Integer = -1
        Dim a As Decimal

        ' For a 64-byte image the last a is 48, which compares bytes 51 to 58.
        For a = 0 To CFW.size - 8 Step offset_FAT16_1
            ' Stops where the 8 bytes compared at a + 3 would run past the image's last byte.
            If a >= CFW.size - 10 Then Exit For
            trying = BitConverter.ToString(CFW.buffer, a + 3, 8)
            If trying = "4D-53-57-49-4E-34-2E-31" Then
                Try
                    m += 1
                    stream_ = New IO.FileStream(Application.StartupPath & "\result\msdos16bitfat" & m.ToString & ".bin", IO.FileMode.Create, IO.FileAccess.Write)
                    ' Each output runs to the image end. With matches at 0x100 and 0x800 in a
                    ' 0x1000-byte image, the first file is 0xF00 bytes long and contains the
                    ' second.
                    stream_.Write(CFW.buffer, a, CFW.size - a)
                    stream_.Close()
                Catch ex As Exception
                    ' Releases the file that a failed write left open.
                    If stream_ IsNot Nothing Then stream_.Close()
                    MessageBox.Show(ex.ToString)
                End Try
                ' This keeps the window responsive during long scans.
                Application.DoEvents()
            End If
        Next


        CFW.destroy()

    End Sub

    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Command holds only the arguments after the program name.
        If Command.Length = 0 Then
            MessageBox.Show("Usage: extractpartitions.exe rom_path", "ExtractPartitions by belranix")
            Application.Exit()
            Exit Sub
        End If
        Try
            extract(Command)
        Catch ex As Exception
            ' A path that can't be read, such as a missing file or several paths given, is shown here.
            MessageBox.Show(ex.ToString)
        End Try
        ' The program always exits after one run, whether or not the extraction succeeded.
        Application.Exit()
    End Sub
End Class
