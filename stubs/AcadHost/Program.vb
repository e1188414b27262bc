' Stands in for AutoCAD's command line, written for this plug-in: it opens a drawing from a text
' file, runs the commands that the user types at "Command: " and lists the drawing after each.
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime
Imports ClassLibrary1

Module Program

    ''' <summary>Opens DRAWING: one entity a line, "LINE x1 y1 x2 y2 [layer]" or
    ''' "ARC cx cy radius startAngle endAngle [layer]", angles in degrees.</summary>
    Sub Main(args As String())
        Dim db As New Database()
        HostApplicationServices.WorkingDatabase = db
        Application.DocumentManager.MdiActiveDocument = New Document(db)
        For Each text As String In File.ReadAllLines(args(0))
            Dim words = text.Split(" "c, StringSplitOptions.RemoveEmptyEntries)
            If words.Length = 0 Then Continue For
            Dim count As Integer = If(words(0).ToUpperInvariant() = "LINE", 4, 5)
            Dim n = words.Skip(1).Take(count).Select(Function(word) Double.Parse(word, CultureInfo.InvariantCulture)).ToArray()
            Dim ent As Entity
            If count = 4 Then
                ent = New Line(New Point3d(n(0), n(1), 0), New Point3d(n(2), n(3), 0))
            Else
                ent = New Arc(New Point3d(n(0), n(1), 0), n(2), n(3) * Math.PI / 180, n(4) * Math.PI / 180)
            End If
            If words.Length > count + 1 Then ent.Layer = words(count + 1)
            Call New 把直线和圆弧合并成PL().DrawEntity(ent)
        Next
        List(db)

        Dim commands = GetType(把直线和圆弧合并成PL).Assembly.GetTypes().SelectMany(Function(t) t.GetMethods()).
            Where(Function(m) m.GetCustomAttribute(Of CommandMethodAttribute)() IsNot Nothing).
            ToDictionary(Function(m) m.GetCustomAttribute(Of CommandMethodAttribute)().GlobalName, StringComparer.OrdinalIgnoreCase)
        Do
            Console.Write("Command: ")
            Dim name As String = Console.ReadLine()
            If name Is Nothing Then Exit Do
            name = name.Trim()
            Dim command As MethodInfo = Nothing
            If Not commands.TryGetValue(name, command) Then
                Console.WriteLine($"Unknown command ""{name}"".")
                Continue Do
            End If
            ' Every command gets a new instance of its declaring class, so instance fields never
            ' carry over from one command to the next. AutoCAD instead keeps one instance per
            ' document for a command method that is not Shared.
            command.Invoke(Activator.CreateInstance(command.DeclaringType), Nothing)
            Console.WriteLine()
            List(db)
        Loop
    End Sub

    ''' <summary>Writes one line for each entity of model space that is not erased.</summary>
    Private Sub List(db As Database)
        Using trans As Transaction = db.TransactionManager.StartTransaction()
            Dim table As BlockTable = trans.GetObject(db.BlockTableId, OpenMode.ForRead)
            Dim modelSpace As BlockTableRecord = trans.GetObject(table(BlockTableRecord.ModelSpace), OpenMode.ForRead)
            For Each id As ObjectId In modelSpace
                Dim ent As Entity = trans.GetObject(id, OpenMode.ForRead, True)
                If ent.IsErased Then Continue For
                Dim geometry As String
                If TypeOf ent Is Line Then
                    Dim line As Line = ent
                    geometry = $"LINE {ent.Layer} {Format(line.StartPoint)} {Format(line.EndPoint)}"
                ElseIf TypeOf ent Is Arc Then
                    Dim arc As Arc = ent
                    geometry = $"ARC {ent.Layer} {Format(arc.Center)} r {Format(arc.Radius)} {Format(arc.StartAngle * 180 / Math.PI)}° to {Format(arc.EndAngle * 180 / Math.PI)}°"
                Else
                    Dim pline As Polyline = ent
                    geometry = $"LWPOLYLINE {ent.Layer}" & String.Concat(Enumerable.Range(0, pline.NumberOfVertices).
                        Select(Function(i) $" ({Format(pline.GetPoint2dAt(i).X)}, {Format(pline.GetPoint2dAt(i).Y)}) bulge {Format(pline.GetBulgeAt(i))}"))
                End If
                Console.WriteLine($"{id} {geometry}")
            Next
        End Using
    End Sub

    Private Function Format(point As Point3d) As String
        Return $"({Format(point.X)}, {Format(point.Y)})"
    End Function

    ''' <summary>4 decimals; a value that rounds to zero shows no sign.</summary>
    Private Function Format(value As Double) As String
        Return (Math.Round(value, 4) + 0.0).ToString("0.0000", CultureInfo.InvariantCulture)
    End Function

End Module
