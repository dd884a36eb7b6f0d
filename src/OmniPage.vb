' Runs OCR on an image file and stores each recognised paragraph with its position. For each page
' the engine writes its result to a temporary XML file. The paragraphs in that file are read back,
' scaled from the page's own coordinate space onto a 445 by 576 area, centred, and inserted into
' Spots as one row per paragraph. After each page the job's row in Jobs receives the page number
' and a progress percent. The first exception stops the run: it is logged, the temporary file is
' deleted and False is returned, while rows already inserted stay. Each database helper opens its
' own DBLayer per call and logs query failures instead of throwing.
Imports LiveDBLayer
Imports System.IO
Imports IproPlus
Imports System.Xml

Partial Public Class OmniPage

    ''' <summary>
    ''' Returns True only when every page of the file has been processed, and PageNo is the number
    ''' stored for the first page.
    ''' </summary>
    Friend Shared Function ProcessDocument(ByVal GUID As String, ByVal FileName As String, ByVal CatalogID As String, ByVal PageNo As Integer) As Boolean


        Dim objEngine As New IproPlus.Engine

        Dim doc As IproPlus.Document


        Dim dateStart As Date
        Dim objInfo As ImageInfo
        Dim strConvertedText As String

        Dim sglRatioX As Double
        Dim sglRatioY As Double

        Dim intOffsetX As Integer
        Dim intOffsetY As Integer
        Dim intSourceX As Integer
        Dim intSourceY As Integer
        Dim intCanvasWidth As Integer
        Dim intCanvasHeight As Integer

        Dim intWidth As Integer
        Dim intHeight As Integer
        Dim intMaxX As Integer
        Dim intMaxY As Integer
        Dim intX1 As Integer
        Dim intY1 As Integer
        Dim intX2 As Integer
        Dim intY2 As Integer

        Dim XMLSpots As XmlNodeList
        Dim xmlDoc As XmlDocument
        Dim xmlParentNode As XmlNode
        Dim xmlNode As XmlNode
        Dim xmlNode2 As XmlNode
        Dim strTempXMLFileName As String
        ' One temporary XML name is made per call and reused for each page, then deleted after
        ' that page, or when a page fails.
        strTempXMLFileName = System.Guid.NewGuid.ToString & ".xml"
        ' intCurrentPage is raised before each page, so the first page is numbered PageNo. PageNo 5
        ' with three pages gives 5, 6 and 7.
        Dim intCurrentPage As Integer = PageNo - 1


        Try


            dateStart = Now
            objEngine.Init("", "", "", "")
            doc = objEngine.Documents.Add


            LogEntry("Init - " & (Now - dateStart).ToString(), LogLevel.LowLevelLog)

            dateStart = Now
            doc.LoadImage(FileName, -1, -1)
            LogEntry("Load File - " & (Now - dateStart).ToString(), LogLevel.LowLevelLog)


            LogEntry(FileName, LogLevel.LowLevelLog)

            Dim intTotalPages As Integer
            ' The page count is read once and used only for the progress percent.
            intTotalPages = doc.Pages.Count
            For Each page As IproPlus.Page In doc.Pages
                intCurrentPage = intCurrentPage + 1
                ' Offsets are reset so one page's centring never carries into the next.
                intOffsetX = 0
                intOffsetY = 0
                dateStart = Now
                page.Recognize()

                ' The result goes to AppPath under the per-call name and is loaded straight back
                ' below.
                page.ConvertResults((AppPath() & strTempXMLFileName), objEngine.Converters.Item("Converters.Text.xml"))

                'now read xml file into an xmlparser

                xmlDoc = New XmlDocument

                xmlDoc.Load((AppPath() & strTempXMLFileName))

                LogEntry(FileName, LogLevel.LowLevelLog)

                ' The size is measured from the file by name, not from the current page.
                objInfo = ImageSize(FileName)

                'get height and width
                LogEntry("objInfo.Width = " & objInfo.Width, LogLevel.LowLevelLog)
                LogEntry("objInfo.Height = " & objInfo.Height, LogLevel.LowLevelLog)

                ' A zero width or height falls back to the full 445 by 576 box.
                If objInfo.Height = 0 Or objInfo.Width = 0 Then
                    intSourceX = 445
                    intSourceY = 576
                Else
                    ' Otherwise the source box comes from the image's own proportions against the
                    ' same 445 by 576 limit.
                    ProportionallyResize(objInfo.Width, objInfo.Height, 445, 576, intSourceX, intSourceY)

                    LogEntry("objInfo.Width = " & objInfo.Width, LogLevel.LowLevelLog)
                    LogEntry("objInfo.Height = " & objInfo.Height, LogLevel.LowLevelLog)
                    LogEntry("intSourceX = " & intSourceX, LogLevel.LowLevelLog)
                    LogEntry("intSourceY = " & intSourceY, LogLevel.LowLevelLog)
                End If

                ' Only the first theoreticalPage element is read, and its width and height define
                ' the space that the l, t, r and b paragraph attributes use. Both are converted
                ' implicitly, so a missing or non-numeric attribute throws and fails the document.
                xmlParentNode = xmlDoc.GetElementsByTagName("theoreticalPage").Item(0)
                intMaxX = xmlParentNode.Attributes("width").Value
                intMaxY = xmlParentNode.Attributes("height").Value
                sglRatioX = intSourceX / (intMaxX)
                sglRatioY = intSourceY / (intMaxY)

                'get number of items in array
                XMLSpots = xmlDoc.GetElementsByTagName("para")

                ' intWidth and intHeight receive the drawn size of the page, which is the scale
                ' applied to every paragraph box below.
                ProportionallyResize(intMaxX, intMaxY, intSourceX, intSourceY, intWidth, intHeight, True)
                ' The canvas is set only when the page is narrower than 445. Otherwise it keeps an
                ' older value, which is 0 on the first page and never more than 445, so the offset
                ' below stays 0.
                If intWidth < 445 Then
                    intCanvasWidth = 445
                End If

                If intHeight < 576 Then
                    intCanvasHeight = 576
                End If
                LogEntry("intMaxX = " & intMaxX, LogLevel.LowLevelLog)
                LogEntry("intMaxY = " & intMaxY, LogLevel.LowLevelLog)
                LogEntry("intWidth = " & intWidth, LogLevel.LowLevelLog)
                LogEntry("intHeight = " & intHeight, LogLevel.LowLevelLog)
                LogEntry("intCanvasWidth = " & intCanvasWidth, LogLevel.LowLevelLog)
                LogEntry("intCanvasHeight = " & intCanvasHeight, LogLevel.LowLevelLog)
                If intHeight < intCanvasHeight Then
                    ' Centres the page vertically, so intHeight 500 gives (576 - 500) / 2 = 38.
                    ' Assigning the Double result to an Integer rounds half to even, so intHeight
                    ' 531 gives 22.
                    intOffsetY = (intCanvasHeight - intHeight) / 2
                Else
                    intOffsetY = 0
                End If
                If intWidth < intCanvasWidth Then
                    intOffsetX = (intCanvasWidth - intWidth) / 2
                Else
                    intOffsetX = 0
                End If
                LogEntry("intOffsetX = " & intOffsetX, LogLevel.LowLevelLog)
                LogEntry("intOffsetY = " & intOffsetY, LogLevel.LowLevelLog)

                ' For each node in the array
                For Each xmlParentNode In XMLSpots
                    'Get each group of words in that line
                    strConvertedText = ""
                    ' Text of every grandchild node is joined with no separator, and line breaks
                    ' inside it become spaces.
                    For Each xmlNode In xmlParentNode.ChildNodes

                        'For each word in the line
                        For Each xmlNode2 In xmlNode.ChildNodes
                            strConvertedText = strConvertedText & xmlNode2.InnerText.Replace(vbCrLf, " ")
                        Next


                    Next

                    ' Maps page coordinates onto the drawn box: with intMaxX 2400, intWidth 445
                    ' and l 1200 the result is Int(222.5) = 222 plus intOffsetX.
                    intX1 = Int(xmlParentNode.Attributes("l").Value / intMaxX * intWidth) + intOffsetX
                    intY1 = Int(xmlParentNode.Attributes("t").Value / intMaxY * intHeight) + intOffsetY
                    intX2 = Int(xmlParentNode.Attributes("r").Value / intMaxX * intWidth) + intOffsetX
                    intY2 = Int(xmlParentNode.Attributes("b").Value / intMaxY * intHeight) + intOffsetY

                    ' CInt on CatalogID runs before UpdateSpots is entered, so a non-numeric
                    ' catalog ID throws here and fails the document, unlike database errors inside
                    ' UpdateSpots.
                    UpdateSpots(CInt(CatalogID), intCurrentPage, intX1, intY1, intX2, intY2, strConvertedText)
                Next


                'clean up temp file
                xmlDoc = Nothing
                ' Deleted before the next page converts to the same name.
                File.Delete(AppPath() & strTempXMLFileName)


                LogEntry("Page " & intCurrentPage & " - " & (Now - dateStart).ToString, LogLevel.LowLevelLog)
                ' The percent is (pages done + total) / (2 * total), so it always starts above 50.
                ' With two pages it reports 75, then 100, whatever PageNo is. CurrentPage receives
                ' the number of the page just processed.
                UpdateJob(GUID, intCurrentPage, intCurrentPage - PageNo + 1 + intTotalPages, intTotalPages * 2)
            Next

        Catch ex As Exception
            LogEntry(ex.Message, LogLevel.LowLevelLog)
            ' File.Delete does not throw when the file itself does not exist, so failures before
            ' conversion also reach Return False.
            File.Delete(AppPath() & strTempXMLFileName)
            Return False

        End Try
        Return True

    End Function

    ''' <summary>
    ''' Writes page progress for a job. With two pages from PageNo 1 the caller passes 3 of 4 and
    ''' then 4 of 4, giving 75 and then 100, while a total of 0 or less gives 0. Query failures add
    ''' ADOErrors to the log.
    ''' </summary>
    Private Shared Sub UpdateJob(ByVal JobGUID As String, ByVal PageNo As Integer, ByVal CurrentSection As Integer, ByVal TotalSections As Integer)


        'get a db connection
        Dim objDB As New LiveDBLayer.DBLayer

        'get percent
        Dim sglPercent As Single
        If TotalSections > 0 Then
            sglPercent = (CurrentSection / TotalSections) * 100
        Else
            sglPercent = 0
        End If

        Dim sqlQuery As String = "UPDATE Jobs SET CurrentPage = " & PageNo & ", LastAccessed = " & LiveServerADO.GetValueString(Now) & ", StatusPercent = " & sglPercent.ToString & " WHERE GUID = " & LiveServerADO.GetValueString(JobGUID)
        Try


            If objDB.ExecuteQuery(sqlQuery) = False Then
                LogEntry("Unable to Execute Query " & sqlQuery & " - " & objDB.ADOErrors, LogLevel.LowLevelLog)
            End If

            If Not objDB.Connection Is Nothing Then
                objDB.Connection.Dispose()
            End If
        Catch ex As Exception
            LogEntry("Update Job - " & ex.Message, LogLevel.LowLevelLog)
        End Try
        objDB = Nothing


    End Sub

    ''' <summary>
    ''' Stores one recognised paragraph as a spot. Query failures are logged with ADOErrors, and
    ''' exceptions are logged instead of thrown.
    ''' </summary>
    Private Shared Sub UpdateSpots(ByVal CatalogID As Integer, ByVal PageNo As Integer, ByVal X1 As Integer, ByVal Y1 As Integer, ByVal X2 As Integer, ByVal Y2 As Integer, ByVal Text As String)

        'get a db connection
        Dim objDB As New LiveDBLayer.DBLayer

        ' Values are passed separately to ExecuteQuery, numbered $1 to $7 in the order they
        ' follow.
        Dim sqlQuery As String = "INSERT INTO Spots (CatalogID, PageNo, X1, Y1, X2, Y2, Text) VALUES ($1, $2, $3, $4, $5, $6, $7)"
        Try
            If objDB.ExecuteQuery(sqlQuery, CatalogID, PageNo, X1, Y1, X2, Y2, Text) = False Then
                LogEntry("Unable to Execute Query " & sqlQuery & " - " & objDB.ADOErrors, LogLevel.LowLevelLog)
            End If

            If Not objDB.Connection Is Nothing Then
                objDB.Connection.Dispose()
            End If
        Catch ex As Exception
            LogEntry("Update Spots - " & ex.Message, LogLevel.LowLevelLog)
        End Try
        objDB = Nothing

    End Sub

End Class
