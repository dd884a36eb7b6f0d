' Stands in for the OCR engine's interop types: a loaded image file with one Page per frame.
' The whole file is read once by Debian's tesseract; each page takes its own rows.
Imports System.Drawing
Imports System.Drawing.Imaging

Public Class Document

    Public ReadOnly Pages As New List(Of Page)
    Private strFileName As String
    Private strRows()() As String

    ''' <summary>
    ''' Throws when the file is missing or is no image.
    ''' </summary>
    Public Sub LoadImage(ByVal FileName As String, ByVal A As Integer, ByVal B As Integer)
        strFileName = FileName
        Using objImage As Image = Image.FromFile(FileName)
            For intPage As Integer = 1 To objImage.GetFrameCount(FrameDimension.Page)
                Pages.Add(New Page(Me, intPage))
            Next
        End Using
    End Sub

    ''' <summary>
    ''' The tsv rows of tesseract's reading of the file, without its header, split into their
    ''' columns: level, page_num, block_num, par_num, line_num, word_num, left, top, width, height,
    ''' conf, text.
    ''' </summary>
    Friend Function Rows() As String()()
        If strRows Is Nothing Then
            Dim objStart As New ProcessStartInfo("tesseract", """" & strFileName & """ stdout tsv")
            objStart.UseShellExecute = False
            objStart.RedirectStandardOutput = True
            Using objProcess As Process = Process.Start(objStart)
                Dim strOutput As String = objProcess.StandardOutput.ReadToEnd()
                objProcess.WaitForExit()
                If objProcess.ExitCode <> 0 Then
                    Throw New InvalidOperationException("tesseract failed on " & strFileName & " with exit code " & objProcess.ExitCode)
                End If
                strRows = strOutput.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Skip(1).Select(Function(r) r.Split(vbTab(0))).ToArray()
            End Using
        End If
        Return strRows
    End Function

End Class
