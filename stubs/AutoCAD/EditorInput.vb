' A plain stand-in for AutoCAD's .NET API (Autodesk.AutoCAD.EditorInput), written for this plug-in.
' The command line is the console: prompts go to standard output, picks come from standard input.
Imports Autodesk.AutoCAD.DatabaseServices

Namespace Autodesk.AutoCAD.EditorInput

    Public Enum PromptStatus
        OK
        Cancel
        [Error]
    End Enum

    Public Class PromptSelectionOptions
        Public Property MessageForAdding As String
    End Class

    Public Class SelectionFilter
        Friend ReadOnly Values As TypedValue()

        Public Sub New(values As TypedValue())
            Me.Values = values
        End Sub
    End Class

    Public Class SelectionSet
        Private ReadOnly ids As ObjectId()

        Friend Sub New(ids As ObjectId())
            Me.ids = ids
        End Sub

        Public Function GetObjectIds() As ObjectId()
            Return ids
        End Function
    End Class

    Public Class PromptSelectionResult
        Public ReadOnly Property Status As PromptStatus
        Public ReadOnly Property Value As SelectionSet

        Friend Sub New(status As PromptStatus, value As SelectionSet)
            Me.Status = status
            Me.Value = value
        End Sub
    End Class

    Public Class Editor
        Private ReadOnly database As Database

        Friend Sub New(database As Database)
            Me.database = database
        End Sub

        Public Sub WriteMessage(message As String)
            Console.Write(message)
        End Sub

        ''' <summary>Reads the numbers of the picked entities from one line and keeps each entity once
        ''' that stands in the drawing, is not erased and has a DXF name that the filter allows.</summary>
        Public Function GetSelection(options As PromptSelectionOptions, filter As SelectionFilter) As PromptSelectionResult
            Console.Write(options.MessageForAdding & ": ")
            Dim line As String = Console.ReadLine()
            If line Is Nothing Then Return New PromptSelectionResult(PromptStatus.Cancel, Nothing)
            Dim names = filter.Values.Where(Function(v) v.TypeCode = DxfCode.Start).
                SelectMany(Function(v) CStr(v.Value).Split(","c).Select(Function(name) name.Trim().ToUpperInvariant())).ToArray()
            Dim picked As New List(Of ObjectId)
            For Each word As String In line.Split({" "c, ","c}, StringSplitOptions.RemoveEmptyEntries)
                Dim number As Integer
                If Not Integer.TryParse(word, number) Then Continue For
                Dim ent = TryCast(database.Find(number), Entity)
                If ent Is Nothing OrElse ent.IsErased OrElse picked.Contains(ent.ObjectId) Then Continue For
                Dim dxfName As String = If(TypeOf ent Is Polyline, "LWPOLYLINE", ent.GetType().Name.ToUpperInvariant())
                If names.Contains(dxfName) Then picked.Add(ent.ObjectId)
            Next
            If picked.Count = 0 Then Return New PromptSelectionResult(PromptStatus.Error, Nothing)
            Return New PromptSelectionResult(PromptStatus.OK, New SelectionSet(picked.ToArray()))
        End Function
    End Class

End Namespace
