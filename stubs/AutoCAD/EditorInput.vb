' A plain stand-in for AutoCAD's .NET API (Autodesk.AutoCAD.EditorInput): AutoCAD cannot run here.
' The command line is the console.
Namespace Autodesk.AutoCAD.EditorInput

    Public Class Editor
        Private viewTwist As Double

        Public Function GetCurrentView() As ViewTableRecord
            Return New ViewTableRecord With {.ViewTwist = viewTwist}
        End Function

        Public Sub SetCurrentView(value As ViewTableRecord)
            viewTwist = value.ViewTwist
        End Sub

        Public Sub WriteMessage(message As String, ParamArray parameter As Object())
            Console.Write(If(parameter.Length = 0, message, String.Format(message, parameter)))
        End Sub
    End Class

End Namespace
