' Stand-in for the maker's AutoCAD helper library, which can't be had: only the members the
' plug-in calls, working on the active drawing.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput

Namespace PELREDEX_AutoCAD

    Public Module Commons1
        ''' <summary>The active drawing, or Nothing when none is open.</summary>
        Public Function ThisDocument() As Document
            Return Core.Application.DocumentManager.MdiActiveDocument
        End Function

        Public Function ThisDatabase() As Database
            Return ThisDocument()?.Database
        End Function

        Public Function ThisEditor() As Editor
            Return ThisDocument()?.Editor
        End Function

        ''' <summary>A transaction on the database given, else on the active drawing's; Nothing
        ''' when there is no database.</summary>
        Public Function NewTrans(Optional db As Database = Nothing) As Transaction
            If db Is Nothing Then db = ThisDatabase()
            Return db?.TransactionManager.StartTransaction()
        End Function

        ''' <summary>Called with the product's name on load. The host stand-in keeps no register
        ''' of loaded products, so there is nothing to mark.</summary>
        Public Sub Activate(name As String)
        End Sub
    End Module

    Public Class AcadDrawing
        Private ReadOnly Db As Database
        Private ReadOnly Trans As Transaction

        Public Sub New(db As Database, trans As Transaction)
            Me.Db = db
            Me.Trans = trans
        End Sub

        ''' <summary>The drawing's layouts read through the transaction: name to ObjectId.</summary>
        Public Function Layouts(mode As OpenMode) As Hashtable
            Dim result As New Hashtable
            For Each entry As DBDictionaryEntry In CType(Trans.GetObject(Db.LayoutDictionaryId, mode), DBDictionary)
                result.Add(entry.Key, entry.Value)
            Next
            Return result
        End Function
    End Class
End Namespace
