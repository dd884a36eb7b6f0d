' Entry point for one OCR job. It reads a job GUID, an image file name, a catalog ID and an
' optional first page number from the command line, passes them to OmniPage.ProcessDocument, and
' then sets the job's row in Jobs to Finished or Error with StatusPercent 100. A missing GUID,
' file name or catalog ID ends the run at once, before anything is logged or written. Any
' exception inside Main is logged and the job is marked Error.
Imports System.Configuration
Imports LiveDBLayer
Imports IproPlus


Module OCRJPG

    Public Sub Main()
        Dim reader As New AppSettingsReader()
        ' Declared outside the Try so the Catch block can still mark this job Error.
        Dim strGUID As String = Nothing


        Try

            Dim intFirstPage As Integer
            Dim strFileName As String
            Dim strCatalogID As String

            'first arg is always GUID
            If My.Application.CommandLineArgs.Count > 0 Then
                strGUID = My.Application.CommandLineArgs(0)
            Else
                Return
            End If

            'second is filename
            If My.Application.CommandLineArgs.Count > 1 Then
                strFileName = My.Application.CommandLineArgs(1)
            Else
                ' Without a file name or catalog ID the job row is left untouched, because Main
                ' returns before any update.
                Return
            End If

            'third is CatalogID
            If My.Application.CommandLineArgs.Count > 2 Then
                strCatalogID = My.Application.CommandLineArgs(2)
            Else
                Return
            End If

            'fourth is the first page number
            If My.Application.CommandLineArgs.Count > 3 Then
                ' The text is converted implicitly. A non-numeric value throws, and the catch
                ' below logs it and marks the job Error.
                intFirstPage = My.Application.CommandLineArgs(3)
            Else
                intFirstPage = 1
            End If

            'now that we have all the variables
            'start doing something useful...
            LogEntry(strCatalogID, LogLevel.LowLevelLog)

            ' ProcessDocument logs its own failures and returns False, so both outcomes reach a
            ' final status update here.
            If OmniPage.ProcessDocument(strGUID, strFileName, strCatalogID, intFirstPage) Then
                'Okay
                UpdateJob(strGUID, False)

            Else
                UpdateJob(strGUID, True)
            End If

        Catch ex As Exception
            LogEntry(ex.Message, LogLevel.LowLevelLog)
            UpdateJob(strGUID, True)

        End Try


    End Sub

    Private Sub UpdateJob(ByVal JobGUID As String, ByVal PageNo As Integer, ByVal CurrentSection As Integer, ByVal TotalSections As Integer)


        'get a db connection
        Dim objDB As New LiveDBLayer.DBLayer

        'get percent
        Dim sglPercent As Single
        ' A zero or negative total gives 0, while CurrentSection 3 of 4 gives 75.
        If TotalSections > 0 Then
            sglPercent = (CurrentSection / TotalSections) * 100
        Else
            sglPercent = 0
        End If

        Dim sqlQuery As String = "UPDATE Jobs SET CurrentPage = " & PageNo & ", LastAccessed = " & LiveServerADO.GetValueString(Now) & ", StatusPercent = " & sglPercent.ToString & " WHERE GUID = " & LiveServerADO.GetValueString(JobGUID)


        If objDB.ExecuteQuery(sqlQuery) = False Then
            LogEntry("Unable to Execute Query " & sqlQuery, LogLevel.LowLevelLog)
        End If

        ' Checking for Nothing first keeps a layer without a connection from throwing here.
        If Not objDB.Connection Is Nothing Then
            objDB.Connection.Dispose()
        End If
        objDB = Nothing

    End Sub
    ''' <summary>
    ''' Query and disposal failures are caught and logged, so Main's Catch block can call this
    ''' without a second exception escaping from that part.
    ''' </summary>
    Private Sub UpdateJob(ByVal JobGUID As String, ByVal IsError As Boolean)


        'get a db connection
        Dim objDB As New LiveDBLayer.DBLayer

        Dim strStatus As String
        If IsError = False Then
            strStatus = "'Finished'"
        Else
            strStatus = "'Error'"
        End If
        Dim sqlQuery As String = "UPDATE Jobs SET LastAccessed = " & LiveServerADO.GetValueString(Now) & ", Status = " & strStatus & ",  StatusPercent = 100 WHERE GUID = " & LiveServerADO.GetValueString(JobGUID)


        Try
            If objDB.ExecuteQuery(sqlQuery) = False Then
                LogEntry("Unable to Execute Query " & sqlQuery, LogLevel.LowLevelLog)
            End If

            If Not objDB.Connection Is Nothing Then
                objDB.Connection.Dispose()
            End If
        Catch ex As Exception
            LogEntry("Update Job (finish) - " & ex.Message, LogLevel.LowLevelLog)
        End Try

        objDB = Nothing

    End Sub

End Module
