' A plain stand-in for AutoCAD's .NET API (Autodesk.AutoCAD.Interop): AutoCAD cannot run here, and
' there is no COM. Plain classes stand for the application and document objects.
Namespace Autodesk.AutoCAD.Interop

    Public Interface IAcadApplication
        ReadOnly Property ActiveDocument As IAcadDocument
    End Interface

    Public Interface IAcadDocument
        ReadOnly Property Application As IAcadApplication
        Sub SendCommand(command As String)
    End Interface

    Public Class AcadApplication
        Implements IAcadApplication

        Public ReadOnly Property ActiveDocument As IAcadDocument Implements IAcadApplication.ActiveDocument
            Get
                Return New AcadDocument(ApplicationServices.Application.DocumentManager.MdiActiveDocument)
            End Get
        End Property
    End Class

    Public Class AcadDocument
        Implements IAcadDocument
        Private ReadOnly document As Document

        Friend Sub New(document As Document)
            Me.document = document
        End Sub

        Public ReadOnly Property Application As IAcadApplication Implements IAcadDocument.Application
            Get
                Return New AcadApplication
            End Get
        End Property

        Public Sub SendCommand(command As String) Implements IAcadDocument.SendCommand
            ' Forwards to SendStringToExecute, which AutoCAD queues until the current command
            ' ends, unlike the COM SendCommand, which runs at once.
            document.SendStringToExecute(command, True, False, True)
        End Sub
    End Class

End Namespace
