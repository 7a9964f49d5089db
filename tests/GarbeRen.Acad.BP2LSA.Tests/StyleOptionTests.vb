' Checks that a wall's BP style option becomes a property option on that wall. The style option
' sits in a "StyleOptions" dictionary under the wall's extension dictionary, as an Xrecord holding
' a rule and a wall style name. MigrateStyleOptionsToPropertyOptions reads it, writes a property
' option and counts it. The test then reads the result back through DwgTools.GetPropertyOpt in a
' new transaction.
Imports Autodesk.Aec.Arch.DatabaseServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports GarbeRen.Acad.BP2LSA.DI
Imports GarbeRen.Acad.BP2LSA.ViewModel
Imports GarbeRen.Acad.Common
Imports Xunit

''' <summary>Beside the migration tests, whose shared start begins the log.</summary>
Partial Public Class Bp2LsaTests

    <Fact>
    Public Sub ABpStyleOptionBecomesAPropertyOptionSettingTheWallsStyle()
        Using db As New Database(True, True)
            Dim wallId As ObjectId
            Dim brick As ObjectId
            Using tr = db.TransactionManager.StartTransaction()
                Dim styles As New DictionaryWallStyle(db)
                ' The brick style's id is kept so the last assert can check that the style name in
                ' the Xrecord was turned into this id.
                brick = styles.AddNewRecord("Brick Wall", New WallStyle())
                ' The wall starts on the siding style, so a brick StyleId can only come from the
                ' migrated option.
                Dim wall As New Wall With {.StyleId = styles.AddNewRecord("Siding Wall", New WallStyle())}
                Dim ms As BlockTableRecord = tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(db), OpenMode.ForWrite)
                wallId = ms.AppendEntity(wall)
                tr.AddNewlyCreatedDBObject(wall, True)
                ' A BP style option: use the brick wall style when "da_1 or ds_1" holds.
                wall.CreateExtensionDictionary()
                Dim ext As DBDictionary = tr.GetObject(wall.ExtensionDictionary, OpenMode.ForWrite)
                Dim styleOptions As New DBDictionary()
                ext.SetAt("StyleOptions", styleOptions)
                tr.AddNewlyCreatedDBObject(styleOptions, True)
                ' The Xrecord holds the rule text and then the style name, both as code 1 values;
                ' the rule's double space and unspaced parenthesis test how it is normalised.
                Dim xrec As New Xrecord With {.Data = New ResultBuffer(New TypedValue(1, "da_1  OR(ds_1)"), New TypedValue(1, "Brick Wall"))}
                styleOptions.SetAt("StyleOption1", xrec)
                tr.AddNewlyCreatedDBObject(xrec, True)
                tr.Commit()
            End Using

            ' One entity of the drawing walk the migration makes with Migrate Property Options on.
            Dim count = 0
            Using tr = db.TransactionManager.StartTransaction()
                ' The count is passed in and comes back as 1, one for the single migrated option.
                Call New Bp2LsaViewModel(Nothing, New MessageBoxService(), New MouseService()).MigrateStyleOptionsToPropertyOptions(tr, tr.GetObject(wallId, OpenMode.ForRead), db, count)
                tr.Commit()
            End Using

            Assert.Equal(1, count)
            Using tr = db.TransactionManager.StartTransaction()
                ' Assert.Single also checks that exactly one condition was written.
                Dim cond = Assert.Single(DwgTools.GetPropertyOpt(tr.GetObject(wallId, OpenMode.ForRead), db).Conditions)
                ' The rule is rewritten with single spaces and spaced parentheses: "da_1
                ' OR(ds_1)" becomes "da_1 OR ( ds_1 )".
                Assert.Equal("da_1 OR ( ds_1 )", cond.Rule)
                Assert.Equal("StyleId", cond.SelProperty.Name)
                Assert.Equal(brick, cond.OptValueAsObjectIdModel.ObjectId)
            End Using
        End Using
    End Sub
End Class
