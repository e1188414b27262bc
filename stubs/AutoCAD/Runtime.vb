' A plain stand-in for AutoCAD's .NET API (Autodesk.AutoCAD.Runtime), written for this plug-in.
Namespace Autodesk.AutoCAD.Runtime

    ''' <summary>Marks a method as a command that the user runs by its global name.</summary>
    <AttributeUsage(AttributeTargets.Method)>
    Public Class CommandMethodAttribute
        Inherits Attribute

        Public ReadOnly Property GlobalName As String

        Public Sub New(globalName As String)
            Me.GlobalName = globalName
        End Sub
    End Class

    Public Class Exception
        Inherits System.Exception

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

End Namespace
