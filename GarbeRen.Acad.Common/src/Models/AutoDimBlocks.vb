' Resolves the twelve AutoDim block definitions of a document to ObjectIds, creating any that are
' missing, and exposes them as public fields. All the work happens in the constructor. An instance
' therefore reflects the drawing at construction time and is not refreshed afterwards.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices

Namespace Models
Public Class AutoDimBlocks
    ''' <summary>
    ''' Set only by the constructor. Each Wall field holds the id for the GarbeRenDefaults
    ''' AutoDim_Wall name with the same suffix.
    ''' </summary>
    Public Wall_F As ObjectId
    Public Wall_B As ObjectId
    Public Wall_L As ObjectId
    Public Wall_R As ObjectId
    Public Wall_FL As ObjectId
    Public Wall_FR As ObjectId
    Public Wall_BL As ObjectId
    Public Wall_BR As ObjectId

    ''' <summary>
    ''' The Opening fields take their ids from the AutoDim_Opg names, for example Opening_F from
    ''' AutoDim_Opg_F.
    ''' </summary>
    Public Opening_F As ObjectId
    Public Opening_B As ObjectId
    Public Opening_L As ObjectId
    Public Opening_R As ObjectId

    ''' <summary>
    ''' Each block is looked up by its GarbeRenDefaults name and created only when the lookup yields
    ''' a null ObjectId. All twelve steps run under one document lock and one transaction.
    ''' </summary>
    Public Sub New(doc As Document)
        Dim db As Database = doc.Database

        ' The document lock is taken before the transaction starts, so writes to the database are
        ' allowed even when the call does not come from a command, such as from a palette.
        Using lock = doc.LockDocument()
            Using tr As Transaction = db.TransactionManager.StartTransaction()

                Dim bt As BlockTable = tr.GetObject(db.BlockTableId, OpenMode.ForRead)

                Wall_F = DwgTools.GetBlockId(GarbeRenDefaults.AutoDim_Wall_F)
                ' Comparing an ObjectId with Nothing tests it against the default null id, so only
                ' a failed lookup leads to creation. In a drawing that already has AutoDim_Wall_F,
                ' no block is created for it.
                If Wall_F = Nothing Then Wall_F = DwgTools.CreateBlockId(GarbeRenDefaults.AutoDim_Wall_F)
                Wall_B = DwgTools.GetBlockId(GarbeRenDefaults.AutoDim_Wall_B)
                If Wall_B = Nothing Then Wall_B = DwgTools.CreateBlockId(GarbeRenDefaults.AutoDim_Wall_B)

                Wall_L = DwgTools.GetBlockId(GarbeRenDefaults.AutoDim_Wall_L)
                If Wall_L = Nothing Then Wall_L = DwgTools.CreateBlockId(GarbeRenDefaults.AutoDim_Wall_L)
                Wall_R = DwgTools.GetBlockId(GarbeRenDefaults.AutoDim_Wall_R)
                If Wall_R = Nothing Then Wall_R = DwgTools.CreateBlockId(GarbeRenDefaults.AutoDim_Wall_R)

                Wall_FL = DwgTools.GetBlockId(GarbeRenDefaults.AutoDim_Wall_FL)
                If Wall_FL = Nothing Then Wall_FL = DwgTools.CreateBlockId(GarbeRenDefaults.AutoDim_Wall_FL)
                Wall_FR = DwgTools.GetBlockId(GarbeRenDefaults.AutoDim_Wall_FR)
                If Wall_FR = Nothing Then Wall_FR = DwgTools.CreateBlockId(GarbeRenDefaults.AutoDim_Wall_FR)

                Wall_BL = DwgTools.GetBlockId(GarbeRenDefaults.AutoDim_Wall_BL)
                If Wall_BL = Nothing Then Wall_BL = DwgTools.CreateBlockId(GarbeRenDefaults.AutoDim_Wall_BL)
                Wall_BR = DwgTools.GetBlockId(GarbeRenDefaults.AutoDim_Wall_BR)
                If Wall_BR = Nothing Then Wall_BR = DwgTools.CreateBlockId(GarbeRenDefaults.AutoDim_Wall_BR)

                Opening_F = DwgTools.GetBlockId(GarbeRenDefaults.AutoDim_Opg_F)
                If Opening_F = Nothing Then Opening_F = DwgTools.CreateBlockId(GarbeRenDefaults.AutoDim_Opg_F)
                Opening_B = DwgTools.GetBlockId(GarbeRenDefaults.AutoDim_Opg_B)
                If Opening_B = Nothing Then Opening_B = DwgTools.CreateBlockId(GarbeRenDefaults.AutoDim_Opg_B)

                Opening_L = DwgTools.GetBlockId(GarbeRenDefaults.AutoDim_Opg_L)
                If Opening_L = Nothing Then Opening_L = DwgTools.CreateBlockId(GarbeRenDefaults.AutoDim_Opg_L)
                Opening_R = DwgTools.GetBlockId(GarbeRenDefaults.AutoDim_Opg_R)
                If Opening_R = Nothing Then Opening_R = DwgTools.CreateBlockId(GarbeRenDefaults.AutoDim_Opg_R)

                ' Committing keeps the changes made through this transaction. Disposing it without
                ' a commit would abort them.
                tr.Commit()
            End Using
        End Using

    End Sub

End Class
End Namespace
