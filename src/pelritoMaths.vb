' Points and boxes for the areas of jobs, read from WKT geometry.
Public Module pelritoMaths

    Public Class dPT3d
        Public X As Double
        Public Y As Double
        Public Z As Double

        Public Sub New(ByVal dX As Double, ByVal dY As Double, ByVal dZ As Double)
            X = dX
            Y = dY
            Z = dZ
        End Sub

        ''' <summary>
        ''' Reads a WKT point such as "POINT (5 6)" or "POINT(5 6 7)", or a bare "5 6"; Z is 0
        ''' when absent.
        ''' </summary>
        Public Sub New(ByVal sWKT As String)
            Dim sCoords As String() = sWKT.Substring(sWKT.IndexOf("(") + 1).Replace(")", "").Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            X = Double.Parse(sCoords(0), Globalization.CultureInfo.InvariantCulture)
            Y = Double.Parse(sCoords(1), Globalization.CultureInfo.InvariantCulture)
            If sCoords.Length > 2 Then Z = Double.Parse(sCoords(2), Globalization.CultureInfo.InvariantCulture)
        End Sub
    End Class

    Public Class dRECT3d
        Public pLL As dPT3d
        Public pUR As dPT3d

        ''' <summary>
        ''' Copies both corners, so that growing one never moves the other.
        ''' </summary>
        Public Sub New(ByVal pt1 As dPT3d, ByVal pt2 As dPT3d)
            pLL = New dPT3d(pt1.X, pt1.Y, pt1.Z)
            pUR = New dPT3d(pt2.X, pt2.Y, pt2.Z)
        End Sub

        ''' <summary>
        ''' The lower-left then the upper-right corner as X,Y,Z each, separated by commas.
        ''' </summary>
        Public Function asXYZ() As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "{0},{1},{2},{3},{4},{5}", pLL.X, pLL.Y, pLL.Z, pUR.X, pUR.Y, pUR.Z)
        End Function
    End Class

    ''' <summary>
    ''' Adds every vertex of a LINESTRING or POLYGON (all rings) to nodes, in order.
    ''' </summary>
    Public Sub WKTtoPTS(ByVal sWKT As String, ByVal nodes As List(Of dPT3d))
        For Each sNode As String In sWKT.Substring(sWKT.IndexOf("(") + 1).Replace("(", "").Replace(")", "").Split(","c)
            If sNode.Trim <> "" Then nodes.Add(New dPT3d(sNode))
        Next
    End Sub

    ''' <summary>
    ''' The smallest box holding all the points; Nothing for an empty list.
    ''' </summary>
    Public Function GetNodeListRectangle(ByVal nodes As List(Of dPT3d)) As dRECT3d
        If nodes.Count = 0 Then Return Nothing
        Dim rect As New dRECT3d(nodes(0), nodes(0))
        For Each pt As dPT3d In nodes
            rect.pLL = New dPT3d(Math.Min(rect.pLL.X, pt.X), Math.Min(rect.pLL.Y, pt.Y), Math.Min(rect.pLL.Z, pt.Z))
            rect.pUR = New dPT3d(Math.Max(rect.pUR.X, pt.X), Math.Max(rect.pUR.Y, pt.Y), Math.Max(rect.pUR.Z, pt.Z))
        Next
        Return rect
    End Function

    ''' <summary>
    ''' The smallest box holding both boxes.
    ''' </summary>
    Public Function GetRectUnion(ByVal r1 As dRECT3d, ByVal r2 As dRECT3d) As dRECT3d
        Return GetNodeListRectangle(New List(Of dPT3d) From {r1.pLL, r1.pUR, r2.pLL, r2.pUR})
    End Function

End Module
