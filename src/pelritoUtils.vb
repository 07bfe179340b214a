' Text, file and settings helpers used by JflToOleExporter.
Public Module pelritoUtils

    ''' <summary>
    ''' Shows an error on standard error, since a batch run has no display for a message box.
    ''' </summary>
    Public Sub ShowError(ByVal sMsg As String)
        Console.Error.WriteLine(sMsg)
    End Sub

    ''' <summary>
    ''' Field iIndex (0 is the first) of sLine split at sDelimiter, or "" when there is none.
    ''' </summary>
    Public Function getCSVField(ByVal iIndex As Integer, ByVal sLine As String, ByVal sDelimiter As String) As String
        Dim sFields As String() = Split(sLine, sDelimiter)
        If iIndex < 0 Or iIndex >= sFields.Length Then Return ""
        Return sFields(iIndex)
    End Function

    ''' <summary>
    ''' Gives "name":"value", with each backslash and double quote in the value escaped.
    ''' </summary>
    Public Function mkJSONpair(ByVal sName As String, ByVal sValue As String) As String
        Return Chr(34) & sName & Chr(34) & ":" & Chr(34) & sValue.Replace("\", "\\").Replace(Chr(34), "\" & Chr(34)) & Chr(34)
    End Function

    ''' <summary>
    ''' The value of the pair sName in a line written with mkJSONpair, unescaped; "" when the
    ''' line has no such pair.
    ''' </summary>
    Public Function ExtractJSONfield(ByVal sName As String, ByVal sLine As String) As String
        Dim sKey As String = Chr(34) & sName & Chr(34) & ":" & Chr(34)
        Dim iStart As Integer = sLine.IndexOf(sKey)
        If iStart < 0 Then Return ""
        Dim sValue As New Text.StringBuilder
        Dim i As Integer = iStart + sKey.Length
        While i < sLine.Length AndAlso sLine(i) <> Chr(34)
            If sLine(i) = "\"c AndAlso i + 1 < sLine.Length Then i = i + 1
            sValue.Append(sLine(i))
            i = i + 1
        End While
        Return sValue.ToString
    End Function

    ''' <summary>
    ''' The first line of a .JFL: one JSON object of the job's header values, ended with ",".
    ''' </summary>
    Public Function mkExtendedJobHeader(ByVal sJobID As String, ByVal sDescription As String, ByVal sUserName As String, ByVal sPriority As String, ByVal sDueDate As String) As String
        Return "{" & mkJSONpair("_JOBID", sJobID) & "," & mkJSONpair("_DESCRIPTION", sDescription) & "," &
            mkJSONpair("_USERNAME", sUserName) & "," & mkJSONpair("_PRIORITY", sPriority) & "," &
            mkJSONpair("_DUEDATE", sDueDate) & "},"
    End Function

    ''' <summary>
    ''' Writes sText as the whole file, replacing what was there.
    ''' </summary>
    Public Sub WriteCompleteFile(ByVal sPath As String, ByVal sText As String)
        IO.File.WriteAllText(sPath, sText)
    End Sub

    ''' <summary>
    ''' Reads a settings file of KEY=value lines. Returns all that follows the first "=" on the
    ''' line whose key is sKey, or "" when the file or the key is missing.
    ''' </summary>
    Public Function GetSetting(ByVal sKey As String, ByVal sFile As String) As String
        If IO.File.Exists(sFile) = False Then Return ""
        For Each sLine As String In IO.File.ReadAllLines(sFile)
            Dim iEquals As Integer = sLine.IndexOf("=")
            If iEquals > 0 AndAlso sLine.Substring(0, iEquals) = sKey Then Return sLine.Substring(iEquals + 1)
        Next
        Return ""
    End Function

End Module
