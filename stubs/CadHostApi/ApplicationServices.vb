' Stand-in for the CAD host's API (Bricscad.ApplicationServices): the application with its system
' variables and modeless dialogs, and the open drawings (documents).
Imports Teigha.DatabaseServices

Namespace Bricscad.ApplicationServices

    Public NotInheritable Class Application
        Private Shared ReadOnly pVariables As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {{"CREATEVIEWPORTS", 1}}

        Public Shared ReadOnly Property DocumentManager As New DocumentCollection

        Public Shared Function GetSystemVariable(name As String) As Object
            Return pVariables(name)
        End Function

        Public Shared Sub SetSystemVariable(name As String, value As Object)
            If Not pVariables.ContainsKey(name) Then Throw New ArgumentException("eInvalidInput: " & name)
            pVariables(name) = value
        End Sub

        Public Shared Sub ShowModelessDialog(formToShow As System.Windows.Forms.Form)
            formToShow.Show()
        End Sub
    End Class

    Public Class DocumentCollection
        Private pActive As Document

        ''' <summary>The active drawing; its database becomes the working database.</summary>
        Public Property MdiActiveDocument As Document
            Get
                Return pActive
            End Get
            Set(value As Document)
                pActive = value
                HostApplicationServices.WorkingDatabase = value.Database
            End Set
        End Property

        ''' <summary>Opens a drawing file as the active document.</summary>
        Public Function Open(fileName As String, forReadOnly As Boolean) As Document
            Dim db As New Database(False, True)
            db.ReadDwgFile(fileName, IO.FileShare.Read, True, "")
            MdiActiveDocument = New Document(IO.Path.GetFullPath(fileName), db)
            Return pActive
        End Function

        ''' <summary>A new empty drawing as the active document.</summary>
        Public Function Add(templateFileName As String) As Document
            MdiActiveDocument = New Document("Drawing1.dwg", New Database(True, False))
            Return pActive
        End Function
    End Class

    Public Class Document
        Public ReadOnly Property Name As String
        Public ReadOnly Property Database As Database
        Public ReadOnly Property Editor As EditorInput.Editor

        Friend Sub New(name As String, db As Database)
            Me.Name = name
            Database = db
            Editor = New EditorInput.Editor(Me)
        End Sub

        Public ReadOnly Property TransactionManager As TransactionManager
            Get
                Return Database.TransactionManager
            End Get
        End Property

        Public Function LockDocument() As DocumentLock
            Return New DocumentLock
        End Function

        ''' <summary>Runs a command string; the stand-in knows REGEN.</summary>
        Public Sub SendStringToExecute(command As String, activate As Boolean, wrapUpInactiveDoc As Boolean, echoCommand As Boolean)
            If echoCommand Then Editor.WriteMessage(vbLf & command.Trim)
            If command.Trim.TrimStart("_"c).ToUpper = "REGEN" Then Editor.Regen()
        End Sub
    End Class

    ''' <summary>Only one thread works on the stand-in's drawings, so the lock guards nothing.</summary>
    Public Class DocumentLock
        Implements IDisposable
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
