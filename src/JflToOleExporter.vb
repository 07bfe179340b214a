' Turns the rows of a database query into per-user job files, then writes tile-cache request files
' covering each job's area. GenerateBatchJFLS drives the work. It reads CONNECTION, SQL and
' FEATURE from the task definition file, opens the shared connection and runs the query once. It
' passes each row to CreateJFL, and the returned path goes to GenerateWMSCacheCalls. The _cn field
' is set by Connect and must be open before ExecuteSQL runs; Disconnect closes it at the end.
Imports System.Data.OleDb


Public Class JflToOleExporter

    ''' <summary>
    ''' Raised with a job identifier plus "generated" or "skipped", or with a "Queuing" message
    ''' naming the job and the tile source.
    ''' </summary>
    Public Event eProgress(ByVal sMsg As String)


    ''' <summary>
    ''' Shared by ExecuteSQL and Disconnect; it stays Nothing until Connect creates it.
    ''' </summary>
    Dim _cn As OleDbConnection = Nothing
    Dim _bForceSQLSafeNames As Boolean = False

    Private Function Connect(ByVal sConnectString As String) As Boolean
        _bForceSQLSafeNames = False
        ' Each backslash followed by two single quotes in the stored string becomes a double-quote
        ' character before OLE DB parses it.
        sConnectString = sConnectString.Replace("\''", Chr(34))
        Try
            _cn = New OleDbConnection(sConnectString)
            _cn.Open()
        Catch ex As Exception


            ' On failure the error is shown and False is returned, so GenerateBatchJFLS stops
            ' before any query runs.
            pelritoUtils.ShowError("CONNECT FAIL:" & ex.Message)
            Return False
        End Try

        Return True
    End Function


    Private Sub Disconnect()
        _cn.Close()
    End Sub

    ''' <summary>
    ''' Reads every row into memory as a list of "name&lt;TAB&gt;value" strings in column order, so
    ''' a FOID column holding 17 gives "FOID", a tab, then "17". DBNull values become empty strings
    ''' through ToString. A row that throws while being read is reported and left out, and reading
    ''' continues with the next row.
    ''' </summary>
    Private Function ExecuteSQL(ByVal sSQL As String) As List(Of List(Of String))
        Dim resultRows As List(Of List(Of String)) = New List(Of List(Of String))
        Dim cmd As OleDbCommand = New OleDbCommand(sSQL, _cn)
        Dim rs As OleDbDataReader = cmd.ExecuteReader()


        Try
            If rs.HasRows Then
                While rs.Read()
                    Try
                        Dim resultProperties As List(Of String) = New List(Of String)
                        For i As Integer = 0 To rs.FieldCount - 1
                            Dim sName As String = rs.GetName(i)
                            Dim sValue As String = rs.GetValue(i).ToString
                            resultProperties.Add(sName & vbTab & sValue)

                        Next
                        resultRows.Add(resultProperties)
                    Catch ex As Exception
                        MsgBox("err:" & ex.Message)
                    End Try

                End While

            End If
        Finally
            rs.Close()
        End Try

        Return resultRows

    End Function


    ''' <summary>
    ''' Builds one job from a row. FOID and GEOM get a leading underscore, and every field becomes a
    ''' JSON pair. A row without a non-empty UserName or FOID gives an empty result. The file goes
    ''' to &lt;folder&gt;\&lt;UserName&gt;\&lt;FOID&gt;.JFL and holds a header line and then one
    ''' JSON object line.
    ''' </summary>
    Private Function CreateJFL(ByVal sRow As List(Of String), ByVal sFeature As String, ByVal sJFLfolder As String) As String
        Dim sProperties As String = ""

        'Build the JFL file.
        IO.Directory.CreateDirectory(sJFLfolder)
        Dim sOUTPUTFILE As String = ""
        Dim sUserName As String = "" 'manditory
        Dim sFOID As String = "" 'manditory

        For Each sField As String In sRow

            Dim sLeft As String = pelritoUtils.getCSVField(0, sField, vbTab)

            Dim sRight As String = pelritoUtils.getCSVField(1, sField, vbTab)
            'detect fields to be handled specially
            If sLeft = "FOID" Then
                sLeft = "_FOID"
                sFOID = sRight
            ElseIf sLeft = "GEOM" Then
                sLeft = "_GEOM"
                ' Example: "LINESTRING (1 2, 3 4)" becomes "LINESTRING(1 2,3 4)"; the comma
                ' replacement applies to the whole value.
                sRight = sRight.Replace("LINESTRING (", "LINESTRING(")
                sRight = sRight.Replace(", ", ",")
            ElseIf sLeft = "UserName" Then
                sUserName = sRight
            End If
            sProperties = sProperties & pelritoUtils.mkJSONpair(sLeft, sRight) & ","

        Next


        If sUserName = "" Or sFOID = "" Then Return ""


        sOUTPUTFILE = sJFLfolder & "\" & sUserName
        IO.Directory.CreateDirectory(sOUTPUTFILE)

        sOUTPUTFILE = sJFLfolder & "\" & sUserName & "\" & sFOID & ".JFL"

        ' An existing file is left unchanged, but its path is still returned so that its cache
        ' requests are written again.
        If System.IO.File.Exists(sOUTPUTFILE) Then
            RaiseEvent eProgress(sFOID & " skipped")
            Return sOUTPUTFILE ' file is pre-existing, do not create it but still add it to WMSCACHE
        End If

        RaiseEvent eProgress(sFOID & " generated")
        Dim sJFLJobHeader As String = pelritoUtils.mkExtendedJobHeader(sFOID, "Master Console Generated Job", sUserName, "", "")
        ' The loop's trailing comma is trimmed, _CLASS is put first inside the braces, and one
        ' comma follows the closing brace.
        sProperties = "{" & pelritoUtils.mkJSONpair("_CLASS", sFeature) & "," & sProperties.Trim(","c) & "},"
        pelritoUtils.WriteCompleteFile(sOUTPUTFILE, sJFLJobHeader & Environment.NewLine & sProperties & Environment.NewLine)
        Return sOUTPUTFILE
    End Function

    ''' <summary>
    ''' Merges the rectangles of every _GEOM found in the job file's lines, pads the result, then
    ''' writes one .wmsreq file per tile source. Returns False when the file is missing or no
    ''' rectangle was collected.
    ''' </summary>
    Private Function GenerateWMSCacheCalls(ByVal sJFL As String, ByVal sTaskDefinition As String) As Boolean

        If System.IO.File.Exists(sJFL) = False Then Return False
        ' Requests mirror the job's folder with "outbox" swapped for "wmscache", so
        ' root\outbox\alice becomes root\wmscache\alice.
        Dim sWMSCACHEroot As String = System.IO.Path.GetDirectoryName(sJFL).Replace("outbox", "wmscache")
        Dim sJFLshortName As String = System.IO.Path.GetFileNameWithoutExtension(sJFL)
        Dim sJFLcontent As String() = System.IO.File.ReadAllLines(sJFL)

        Dim jflXY As pelritoMaths.dRECT3d = Nothing
        Dim dBuf As Double
        Dim iWMS As Integer

        For Each sFeature As String In sJFLcontent
            Dim sGeometry As String = pelritoUtils.ExtractJSONfield("_GEOM", sFeature)
            If sGeometry = "" Then Continue For
            Dim featureXY As pelritoMaths.dRECT3d = Nothing

            If sGeometry.StartsWith("LINESTRING") Or sGeometry.StartsWith("POLYGON") Then
                Dim nodes As List(Of pelritoMaths.dPT3d) = New List(Of pelritoMaths.dPT3d)
                pelritoMaths.WKTtoPTS(sGeometry, nodes)
                featureXY = pelritoMaths.GetNodeListRectangle(nodes)
            ElseIf sGeometry.StartsWith("POINT") Then
                Dim pt As pelritoMaths.dPT3d = New pelritoMaths.dPT3d(sGeometry)
                featureXY = New pelritoMaths.dRECT3d(pt, pt)
            End If
            If jflXY Is Nothing Then jflXY = featureXY Else jflXY = pelritoMaths.GetRectUnion(jflXY, featureXY)
        Next

        If jflXY Is Nothing Then Return False
        ' The box grows by 50 units on each side, so (100,200)-(300,400) becomes
        ' (50,150)-(350,450).
        dBuf = 50
        jflXY.pLL.X -= dBuf
        jflXY.pLL.Y -= dBuf
        jflXY.pUR.X += dBuf
        jflXY.pUR.Y += dBuf

        ' Settings WMS1, WMS2 and so on are read in order. The loop ends at the first empty name
        ' or at a name with no matching .txt file beside the task definition, so entries after a
        ' gap are never reached.
        iWMS = 1
        While True
            Dim sWMSsetting As String = "WMS" & iWMS.ToString
            Dim sWMSname As String = pelritoUtils.GetSetting(sWMSsetting, sTaskDefinition)

            If sWMSname = "" Then Exit While
            Dim sWMSfile As String = System.IO.Path.GetDirectoryName(sTaskDefinition) & "\" & sWMSname & ".txt"
            If System.IO.File.Exists(sWMSfile) = False Then Exit While

            RaiseEvent eProgress("Queuing " & sJFLshortName & " " & sWMSname)

            Dim sROOTURL As String = pelritoUtils.GetSetting("ROOTURL", sWMSfile)


            Dim sTILEM As String = pelritoUtils.GetSetting("TILEM", sWMSfile)


            Dim sTILEPIX As String = pelritoUtils.GetSetting("TILEPIX", sWMSfile)


            If sROOTURL.Contains("\''") Then sROOTURL = sROOTURL.Replace("\''", Chr(34))
            ' TILEM defaults to 89.6 and TILEPIX to 256 when the source file leaves them empty.
            If sTILEM = "" Then sTILEM = "89.6"
            If sTILEPIX = "" Then sTILEPIX = "256"

            ' For job F12 and source Streets the file is F12$Streets.wmsreq. It has five lines:
            ' the padded box, root URL, source name, TILEM and TILEPIX, and each run overwrites
            ' it.
            Dim sWMSreq As String = sWMSCACHEroot & "\" & sJFLshortName & "$" & sWMSname & ".wmsreq"
            IO.Directory.CreateDirectory(sWMSCACHEroot)
            IO.File.WriteAllText(sWMSreq, jflXY.asXYZ & Environment.NewLine & sROOTURL & Environment.NewLine & sWMSname & Environment.NewLine & sTILEM & Environment.NewLine & sTILEPIX)

            iWMS = iWMS + 1
        End While
        Return True
    End Function

    ''' <summary>
    ''' Runs the task file sTaskName inside sRootFolder and writes jobs under sRootFolder\outbox.
    ''' Returns False only when the connection cannot be opened, because the result of each cache
    ''' call is ignored.
    ''' </summary>
    Public Function GenerateBatchJFLS(ByVal sRootFolder As String, ByVal sTaskName As String) As Boolean
        Dim sTaskDefinitionFile As String = sRootFolder & "\" & sTaskName
        Dim sconnectString As String = pelritoUtils.GetSetting("CONNECTION", sTaskDefinitionFile)
        If Connect(sconnectString) = False Then Return False

        Try
            Dim sSQL As String = pelritoUtils.GetSetting("SQL", sTaskDefinitionFile)
            Dim sFEATURE As String = pelritoUtils.GetSetting("FEATURE", sTaskDefinitionFile)

            Dim resultRows As List(Of List(Of String)) = ExecuteSQL(sSQL)

            For Each resultProperties As List(Of String) In resultRows
                Dim sJFLfile As String = CreateJFL(resultProperties, sFEATURE, sRootFolder & "\outbox")
                ' An empty path means the row lacked UserName or FOID, so no cache requests are made
                ' for it.
                If sJFLfile <> "" Then GenerateWMSCacheCalls(sJFLfile, sTaskDefinitionFile)
            Next


        Finally
            Disconnect()
        End Try
        Return True
    End Function

End Class
