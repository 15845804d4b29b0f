' Stand-in for AutoCAD's .NET API (Autodesk.AutoCAD.ApplicationServices), not AutoCAD itself: a
' document is a new, empty drawing in memory.
Imports Autodesk.AutoCAD.DatabaseServices

Namespace Autodesk.AutoCAD.ApplicationServices

    Public Class Document
        Public ReadOnly Property Database As New Database(True, False)
        Public ReadOnly Property TransactionManager As TransactionManager
            Get
                Return Database.TransactionManager
            End Get
        End Property
    End Class

End Namespace
