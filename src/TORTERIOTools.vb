Namespace TORTERIOTools

    Public Class TORTERIOMessaging

        Public Enum MsgTypes
            TORTERIO_error_message
        End Enum

        ''' <summary>
        ''' Writes a message to the command line of the active drawing, or to the console when no
        ''' drawing is open: its type, its source, the text and, where given, the exception's message.
        ''' </summary>
        ''' <param name="Reserved">Not used; the callers pass False.</param>
        ''' <param name="ReservedObject">Not used; the callers pass Nothing.</param>
        Public Shared Sub MessageAdd(ByVal MsgText As String, ByVal MsgSource As String, ByVal ex As Exception, ByVal MsgType As MsgTypes, ByVal Reserved As Boolean, ByVal ReservedObject As Object)
            Dim Message As String = "TORTERIO " & If(MsgType = MsgTypes.TORTERIO_error_message, "error", "message") & " (" & MsgSource & "): " & MsgText
            If Not ex Is Nothing Then
                Message &= ": " & ex.Message
            End If
            Dim WorkDocument As Document = TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current
            If WorkDocument Is Nothing Then
                Console.WriteLine(Message)
            Else
                WorkDocument.Editor.WriteMessage(vbLf & Message & vbLf)
            End If
        End Sub

        ''' <summary>
        ''' As MessageAdd, with the calling method as the source.
        ''' </summary>
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)>
        Public Shared Sub MessageAdd2(ByVal MsgText As String, ByVal ex As Exception, ByVal MsgType As MsgTypes, ByVal Reserved As Boolean, ByVal ReservedObject As Object)
            Dim Caller As Reflection.MethodBase = New StackFrame(1).GetMethod
            MessageAdd(MsgText, Caller.DeclaringType.FullName & "." & Caller.Name, ex, MsgType, Reserved, ReservedObject)
        End Sub

    End Class

    Public Class TORTERIOString

        ''' <summary>
        ''' The part of Text at Index (from 0) when split at Separator; "" past the last part.
        ''' </summary>
        Public Shared Function TORTERIO_StringPart(ByVal Text As String, ByVal Index As Integer, ByVal Separator As String) As String
            Dim Parts As String() = Split(Text, Separator)
            If Index <= Parts.GetUpperBound(0) Then
                Return Parts(Index)
            End If
            Return ""
        End Function

    End Class

End Namespace
