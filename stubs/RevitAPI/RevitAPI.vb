' Stands in for Revit's API (RevitAPI.dll): only the members that the add-in uses, so that it
' builds and runs without Revit. Not Revit's own code.

Namespace Autodesk.Revit.Attributes

    Public Enum TransactionMode
        Manual
    End Enum

    Public Enum RegenerationOption
        Manual
    End Enum

    <AttributeUsage(AttributeTargets.Class)> Public Class TransactionAttribute
        Inherits Attribute

        Public Sub New(ByVal mode As TransactionMode)
        End Sub
    End Class

    <AttributeUsage(AttributeTargets.Class)> Public Class RegenerationAttribute
        Inherits Attribute

        Public Sub New(ByVal [option] As RegenerationOption)
        End Sub
    End Class

End Namespace

Namespace Autodesk.Revit.Exceptions

    Public Class InvalidOperationException
        Inherits Exception

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

End Namespace
