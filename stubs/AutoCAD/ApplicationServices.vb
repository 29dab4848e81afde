' A plain stand-in for AutoCAD's .NET API (Autodesk.AutoCAD.ApplicationServices): AutoCAD cannot
' run here. Drawings live in memory; there is no template file, no command processor and no lock.
Namespace Autodesk.AutoCAD.ApplicationServices

    Public NotInheritable Class Application
        Public Shared ReadOnly Property DocumentManager As New DocumentCollection
    End Class

    Public Class DocumentCollection
        Public Property MdiActiveDocument As Document

        ''' <summary>A new drawing with model space and paper space; the template is not read.</summary>
        Public Function Add(templateFileName As String) As Document
            Return New Document(New Database(True, False))
        End Function
    End Class

    Public Class Document
        Public ReadOnly Property Database As Database
        Public ReadOnly Property Editor As New Editor

        Friend Sub New(database As Database)
            Me.Database = database
        End Sub

        Public Function LockDocument() As DocumentLock
            Return New DocumentLock
        End Function

        ''' <summary>With no command processor here, the command is only echoed on the command line.</summary>
        Public Sub SendStringToExecute(command As String, activate As Boolean, wrapUpInactiveDoc As Boolean, echoCommand As Boolean)
            If echoCommand Then Editor.WriteMessage(command)
        End Sub

        ''' <summary>There is no COM here: a plain object in its place.</summary>
        Public Function GetAcadDocument() As Object
            Return New Interop.AcadDocument(Me)
        End Function
    End Class

    Public Class DocumentLock
        Implements IDisposable

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
