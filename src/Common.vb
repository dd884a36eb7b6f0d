Imports System.IO
Imports System.Drawing

''' <summary>
''' The pixel size of an image file. 0 by 0 when it cannot be read.
''' </summary>
Public Structure ImageInfo
    Public Width As Integer
    Public Height As Integer
End Structure

Public Module Common

    ''' <summary>
    ''' The program's own folder, ending in the path separator.
    ''' </summary>
    Public Function AppPath() As String
        Dim strPath As String = AppDomain.CurrentDomain.BaseDirectory
        If Not strPath.EndsWith(Path.DirectorySeparatorChar) Then
            strPath = strPath & Path.DirectorySeparatorChar
        End If
        Return strPath
    End Function

    ''' <summary>
    ''' Appends one line (time, level, message) to OCRJpg.log in the program's folder.
    ''' </summary>
    Public Sub LogEntry(ByVal Message As String, ByVal Level As LogLevel)
        File.AppendAllText(AppPath() & "OCRJpg.log", Now.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & Level.ToString & vbTab & Message & Environment.NewLine)
    End Sub

    Public Function ImageSize(ByVal FileName As String) As ImageInfo
        Dim objInfo As New ImageInfo
        Try
            Using objImage As Image = Image.FromFile(FileName)
                objInfo.Width = objImage.Width
                objInfo.Height = objImage.Height
            End Using
        Catch ex As Exception
            LogEntry("ImageSize - " & ex.Message, LogLevel.LowLevelLog)
        End Try
        Return objInfo
    End Function

    ''' <summary>
    ''' Fits Width by Height inside MaxWidth by MaxHeight, keeping the aspect ratio. A size that
    ''' already fits stays as it is unless AllowEnlarge is True, when it is enlarged to fit.
    ''' </summary>
    Public Sub ProportionallyResize(ByVal Width As Integer, ByVal Height As Integer, ByVal MaxWidth As Integer, ByVal MaxHeight As Integer, ByRef NewWidth As Integer, ByRef NewHeight As Integer, Optional ByVal AllowEnlarge As Boolean = False)
        Dim dblScale As Double = Math.Min(MaxWidth / Width, MaxHeight / Height)
        If dblScale > 1 And Not AllowEnlarge Then
            dblScale = 1
        End If
        NewWidth = CInt(Width * dblScale)
        NewHeight = CInt(Height * dblScale)
    End Sub

End Module
