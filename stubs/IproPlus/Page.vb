' Stands in for the OCR engine's interop types: one frame of a Document, recognised by Debian's
' tesseract and written out as the engine's XML (theoreticalPage, para, lines, words).

Public Class Page

    Private ReadOnly objDocument As Document
    Private ReadOnly intPageNum As Integer
    Private strRows()() As String

    Friend Sub New(ByVal Document As Document, ByVal PageNum As Integer)
        objDocument = Document
        intPageNum = PageNum
    End Sub

    ''' <summary>
    ''' Takes this page's rows of tesseract's reading of the file.
    ''' </summary>
    Public Sub Recognize()
        strRows = objDocument.Rows().Where(Function(c) c(1) = CStr(intPageNum)).ToArray()
    End Sub

    ''' <summary>
    ''' Writes the page's pixel size as theoreticalPage and each paragraph with its box as l, t, r
    ''' and b, its lines and their words. Words after the first of a paragraph begin with a space.
    ''' </summary>
    Public Sub ConvertResults(ByVal FileName As String, ByVal Converter As Object)
        Dim xmlPage As New XElement("page")
        Dim xmlPara As XElement = Nothing
        Dim xmlLine As XElement = Nothing
        Dim blnFirstWord As Boolean
        For Each c As String() In strRows
            Dim intLeft As Integer = CInt(c(6)), intTop As Integer = CInt(c(7))
            Dim intRight As Integer = intLeft + CInt(c(8)), intBottom As Integer = intTop + CInt(c(9))
            Select Case c(0)
                Case "1"
                    xmlPage.Add(New XElement("theoreticalPage", New XAttribute("width", intRight), New XAttribute("height", intBottom)))
                Case "3"
                    xmlPara = New XElement("para", New XAttribute("l", intLeft), New XAttribute("t", intTop), New XAttribute("r", intRight), New XAttribute("b", intBottom))
                    xmlPage.Add(xmlPara)
                    blnFirstWord = True
                Case "4"
                    xmlLine = New XElement("ln")
                    xmlPara.Add(xmlLine)
                Case "5"
                    Dim strWord As String = c(11).Trim()
                    If strWord <> "" Then
                        xmlLine.Add(New XElement("wd", If(blnFirstWord, "", " ") & strWord))
                        blnFirstWord = False
                    End If
            End Select
        Next
        Dim xmlDoc As New XDocument(New XElement("document", xmlPage))
        xmlDoc.Save(FileName)
    End Sub

End Class
