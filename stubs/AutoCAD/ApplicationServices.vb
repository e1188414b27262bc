' A plain stand-in for AutoCAD's .NET API (Autodesk.AutoCAD.ApplicationServices), written for this
' plug-in. The host sets the active document.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput

Namespace Autodesk.AutoCAD.ApplicationServices

    Public Class Application
        Public Shared ReadOnly Property DocumentManager As New DocumentCollection
    End Class

    Public Class DocumentCollection
        Public Property MdiActiveDocument As Document
    End Class

    Public Class Document
        Public ReadOnly Property Database As Database
        Public ReadOnly Property Editor As Editor

        Public Sub New(database As Database)
            Me.Database = database
            Editor = New Editor(database)
        End Sub

        Public Function LockDocument() As DocumentLock
            Return New DocumentLock()
        End Function
    End Class

    ''' <summary>Nothing is locked here: one command runs at a time.</summary>
    Public Class DocumentLock
        Implements IDisposable

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
