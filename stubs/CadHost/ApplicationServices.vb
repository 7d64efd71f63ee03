' Stand-in for the CAD program's application API (Bricscad.ApplicationServices,
' Bricscad.EditorInput): the open drawing, its command line (standard output) and the system
' variables. It cannot run commands.
Imports Bricscad.EditorInput
Imports Teigha.DatabaseServices

Namespace Bricscad.ApplicationServices

    Public Class Application
        ' File dialogs are on (FILEDIA 1) until something turns them off.
        Private Shared ReadOnly SystemVariables As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {{"FILEDIA", 1}}

        Public Shared ReadOnly Property DocumentManager As New DocumentCollection()

        Public Shared Sub SetSystemVariable(Name As String, Value As Object)
            SystemVariables(Name) = Value
        End Sub

        Public Shared Function GetSystemVariable(Name As String) As Object
            Return SystemVariables(Name)
        End Function
    End Class

    Public Class DocumentCollection
        Public Property MdiActiveDocument As Document
    End Class

    Public Class Document
        Public ReadOnly Property Name As String
        Public ReadOnly Property Database As New Database()
        Public ReadOnly Property Editor As Editor

        ''' <summary>A new drawing that is to be saved as FileName.</summary>
        Public Sub New(FileName As String)
            Name = FileName
            Database.Filename = FileName
            Editor = New Editor(Me)
        End Sub

        Public Function LockDocument() As DocumentLock
            Return New DocumentLock()
        End Function

        ''' <summary>Writes Command to the command line, where a carriage return ends the line.</summary>
        Public Sub SendStringToExecute(Command As String, Activate As Boolean, WrapUpInactiveDoc As Boolean, EchoCommand As Boolean)
            Editor.WriteMessage(Command.Replace(vbCr, vbLf))
        End Sub
    End Class

    Public Class DocumentLock
        Implements IDisposable

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace

Namespace Bricscad.EditorInput

    Public Class Editor
        Public ReadOnly Property Document As ApplicationServices.Document

        Friend Sub New(Document As ApplicationServices.Document)
            Me.Document = Document
        End Sub

        Public Sub WriteMessage(Message As String)
            Console.Write(Message)
        End Sub
    End Class

End Namespace
