Imports System.Globalization
Imports System.IO
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports ClassLibrary1
Imports Xunit

' The active document and the console are shared, so every test stays in this one class.
Public Class ToPLTests

    ''' <summary>Opens a new drawing as the host does and adds the entities through DrawEntity.</summary>
    Private Shared Function Drawing(ParamArray entities As Entity()) As String
        Dim db As New Database()
        HostApplicationServices.WorkingDatabase = db
        Application.DocumentManager.MdiActiveDocument = New Document(db)
        Return String.Join(" ", entities.Select(Function(ent) New 把直线和圆弧合并成PL().DrawEntity(ent)))
    End Function

    ''' <summary>The entities of model space that are not erased.</summary>
    Private Shared Function ModelSpace() As List(Of Entity)
        Dim db = HostApplicationServices.WorkingDatabase
        Dim found As New List(Of Entity)
        Using trans = db.TransactionManager.StartTransaction()
            Dim table As BlockTable = trans.GetObject(db.BlockTableId, OpenMode.ForRead)
            For Each id As ObjectId In CType(trans.GetObject(table(BlockTableRecord.ModelSpace), OpenMode.ForRead), BlockTableRecord)
                Dim ent As Entity = trans.GetObject(id, OpenMode.ForRead, True)
                If Not ent.IsErased Then found.Add(ent)
            Next
        End Using
        Return found
    End Function

    ''' <summary>Runs ToPLTest with the picks typed and returns the polylines of model space, each as
    ''' its layer and its vertices with their bulges, rounded to 4 decimals.</summary>
    Private Shared Function ToPLTest(picks As String) As String()
        Console.SetIn(New StringReader(picks & vbLf))
        Call New 把直线和圆弧合并成PL().MyPolyline()
        Return ModelSpace().OfType(Of Polyline)().Select(Function(pline) pline.Layer & String.Concat(
            Enumerable.Range(0, pline.NumberOfVertices).Select(
                Function(i) $" {R(pline.GetPoint2dAt(i).X)},{R(pline.GetPoint2dAt(i).Y)},{R(pline.GetBulgeAt(i))}"))).ToArray()
    End Function

    Private Shared Function R(value As Double) As String
        Return (Math.Round(value, 4) + 0.0).ToString(CultureInfo.InvariantCulture)
    End Function

    Private Shared Function L(x1 As Double, y1 As Double, x2 As Double, y2 As Double, Optional layer As String = "0") As Line
        Return New Line(New Point3d(x1, y1, 0), New Point3d(x2, y2, 0)) With {.Layer = layer}
    End Function

    Private Shared Function A(cx As Double, cy As Double, radius As Double, startDegrees As Double, endDegrees As Double) As Arc
        Return New Arc(New Point3d(cx, cy, 0), radius, startDegrees * Math.PI / 180, endDegrees * Math.PI / 180)
    End Function

    <Fact>
    Public Sub JoinsEachChainIntoOnePolylineAndErasesThePickedCurves()
        Dim pipesFirst = A(50, 0, 10 * Math.Sqrt(2), 315, 45)   ' a quarter that crosses angle 0
        pipesFirst.Layer = "pipes"
        Dim curves As Entity() = {
            L(0, 0, 10, 0, "walls"),
            pipesFirst,
            L(20, 20, 20, 10, "doors"),   ' appended by its end
            L(55, -15, 40, -15),          ' prepended by its start
            A(-5, 0, 5, 90, 0),           ' 270°, prepended by its end
            A(60, -15, 5, 90, 180),       ' prepended by its start, so walked clockwise
            A(10, 10, 10, 270, 0),        ' appended by its start
            A(60, 15, 5, 180, 270),       ' appended by its end, so walked clockwise
            A(10, 10, 10, 45, 225)}       ' a semicircle on its own

        Assert.Equal({"walls -5,5,2.4142 0,0,0 10,0,0.4142 20,10,0 20,20,0",
                      "pipes 40,-15,0 55,-15,-0.4142 60,-10,0.4142 60,10,-0.4142 55,15,0",
                      "0 17.0711,17.0711,1 2.9289,2.9289,0"}, ToPLTest(Drawing(curves)))
        Assert.All(curves, Sub(curve) Assert.True(curve.IsErased))
    End Sub

    <Fact>
    Public Sub LeavesTheDrawingAsItWasWhenFewerThanTwoCurvesArePicked()
        Dim line = L(0, 0, 10, 0)
        Dim pline As New Polyline()
        pline.AddVertexAt(0, New Point2d(10, 0), 0, 0, 0)
        pline.AddVertexAt(1, New Point2d(20, 0), 0, 0, 0)
        Dim ids = Drawing(line, pline).Split(" "c)

        ' One curve; an empty line; a polyline, which the command's filter drops, beside one curve.
        For Each picks In {ids(0), "", $"{ids(1)} {ids(0)}"}
            Assert.Equal({"0 10,0,0 20,0,0"}, ToPLTest(picks))
            Assert.False(line.IsErased)
        Next
    End Sub

    <Fact>
    Public Sub DrawEntityAddsTheEntityToModelSpaceOnce()
        Dim line = L(0, 0, 10, 0)
        Drawing()
        Dim plugin As New 把直线和圆弧合并成PL()
        Dim id = plugin.DrawEntity(line)
        Assert.Equal(line.ObjectId, id)
        Assert.Equal({line}, ModelSpace())

        Dim written As New StringWriter()
        Console.SetOut(written)
        Assert.Equal(ObjectId.Null, plugin.DrawEntity(line))
        Assert.Equal("eAlreadyInDb", written.ToString())
        Assert.Equal({line}, ModelSpace())
    End Sub

End Class
