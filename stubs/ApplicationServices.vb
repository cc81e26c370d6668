' Stand-in for AutoCAD's Autodesk.AutoCAD.ApplicationServices (with its Core) and EditorInput, not
' AutoCAD: the open drawings, the command line and the system variables the plug-in reads.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput

Namespace Autodesk.AutoCAD.ApplicationServices

    Public NotInheritable Class Application
        ''' <summary>AutoCAD's COM object; there is no COM here, so it is Nothing.</summary>
        Public Shared ReadOnly Property AcadApplication As Object
        ''' <summary>Whether AutoCAD's text window is shown; the stand-in has none.</summary>
        Public Shared ReadOnly Property DisplayTextScreen As Boolean
    End Class

    Public Class Document
        Public ReadOnly Property Database As New Database
        Public ReadOnly Property Editor As New Editor
        Public Property IsDisposed As Boolean

        Public Function LockDocument() As DocumentLock
            Return New DocumentLock
        End Function
    End Class

    ''' <summary>One thread runs every command here, so a lock holds nothing.</summary>
    Public Class DocumentLock
        Implements IDisposable

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class DocumentCollectionEventArgs
        Inherits EventArgs
        Public ReadOnly Property Document As Document

        Friend Sub New(document As Document)
            Me.Document = document
        End Sub
    End Class

    Public Class DocumentCollection
        Private ReadOnly Documents As New List(Of Document)
        Private Active As Document
        Public Event DocumentActivated(sender As Object, e As DocumentCollectionEventArgs)
        Public Event DocumentToBeDestroyed(sender As Object, e As DocumentCollectionEventArgs)

        Public ReadOnly Property Count As Integer
            Get
                Return Documents.Count
            End Get
        End Property

        Public Property MdiActiveDocument As Document
            Get
                Return Active
            End Get
            Set(value As Document)
                Active = value
                HostApplicationServices.WorkingDatabase = value?.Database
                If value IsNot Nothing Then RaiseEvent DocumentActivated(Me, New DocumentCollectionEventArgs(value))
            End Set
        End Property

        ''' <summary>Opens a new drawing and makes it active.</summary>
        Friend Sub Add()
            Dim document As New Document
            Documents.Add(document)
            MdiActiveDocument = document
        End Sub

        ''' <summary>Closes a drawing; the last one opened of those left becomes active.</summary>
        Friend Sub Close(document As Document)
            RaiseEvent DocumentToBeDestroyed(Me, New DocumentCollectionEventArgs(document))
            Documents.Remove(document)
            document.IsDisposed = True
            MdiActiveDocument = Documents.LastOrDefault()
        End Sub
    End Class
End Namespace

Namespace Autodesk.AutoCAD.ApplicationServices.Core

    Public NotInheritable Class Application
        Public Shared ReadOnly Property DocumentManager As New DocumentCollection
        ''' <summary>The host's main window, whose thread runs the commands.</summary>
        Public Shared Property MainWindow As Form

        ''' <summary>Only ACADVER is held: the stand-in's own version.</summary>
        Public Shared Function GetSystemVariable(name As String) As Object
            Return If(name.Equals("ACADVER", StringComparison.OrdinalIgnoreCase), "25.0", Nothing)
        End Function
    End Class
End Namespace

Namespace Autodesk.AutoCAD.EditorInput

    ''' <summary>The command line: messages go to standard output.</summary>
    Public Class Editor
        Public Sub WriteMessage(message As String)
            Console.Write(message)
        End Sub
    End Class
End Namespace
