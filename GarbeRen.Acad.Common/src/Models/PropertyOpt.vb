' Represents a set of property conditions tied to one entity, and finds an existing option with an
' equivalent setup. FindDuplicate walks a caller-supplied list inside one read-only transaction.
' It filters candidates by condition count, exact entity type, dynamic block definition and
' attribute-bearing block definition, then compares conditions pairwise by index. PropertyOptCond
' reads the IsLoading field while conditions are being filled in. Properties and Conditions are
' observable collections created in the constructor, and Element links the option to an
' ElementModel.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports Autodesk.AutoCAD.DatabaseServices
Imports GarbeRen.Common.Models
Imports GarbeRen.Logging

Namespace Models
    Public Class PropertyOpt
        Inherits ObjectOptBase

        ''' <summary>
        ''' While this is True, PropertyOptCond skips resetting OptValue when SelProperty changes,
        ''' so conditions can be restored with their stored values. Set it before populating
        ''' Conditions and clear it afterwards.
        ''' </summary>
        Public IsLoading As Boolean = False

        ''' <summary>
        ''' Returns the first entry of DistinctOpts that matches this option, or Nothing if none
        ''' does. With CheckDistance True, a match must also pass DwgTools.GroupInPlaceOptionLabels
        ''' for the two entities. Missing ps and db fall back to a new ProjectSettings and the
        ''' working database.
        ''' </summary>
        Public Function FindDuplicate(DistinctOpts As List(Of PropertyOpt), Optional CheckDistance As Boolean = False, Optional ps As ProjectSettings = Nothing, Optional db As Autodesk.AutoCAD.DatabaseServices.Database = Nothing) As PropertyOpt
            LogService._logger.LogInformation(String.Format("{0}.{1} END", "PropertyOpt", "FindDuplicate"), Nothing)
            If ps Is Nothing Then
                ps = New ProjectSettings
            End If

            If db Is Nothing Then
                db = HostApplicationServices.WorkingDatabase
            End If

            ' The transaction only opens objects for read, and nothing is committed. It has to
            ' span the whole loop because the block references and table records are read through
            ' it.
            Using tr As Transaction = db.TransactionManager.StartTransaction()
                For Each opt As PropertyOpt In DistinctOpts
                    ' Type objects are compared by reference, so only the exact same runtime type
                    ' passes; a subclass does not match its base.
                    If opt.Conditions.Count <> Conditions.Count OrElse opt.Ent.GetType IsNot Ent.GetType() Then
                        Continue For
                    End If

                    ' For block references, both sides must agree on being dynamic. When both are,
                    ' their dynamic block definitions must share a name.
                    If TypeOf Ent Is BlockReference Then
                        Dim br1 As BlockReference = tr.GetObject(Ent.ObjectId, OpenMode.ForRead)
                        Dim br2 As BlockReference = tr.GetObject(opt.Ent.ObjectId, OpenMode.ForRead)

                        If br1.IsDynamicBlock Then
                            If br2.IsDynamicBlock Then
                                Dim btr1 As BlockTableRecord = tr.GetObject(br1.DynamicBlockTableRecord, OpenMode.ForRead)
                                Dim btr2 As BlockTableRecord = tr.GetObject(br2.DynamicBlockTableRecord, OpenMode.ForRead)
                                If btr1.Name <> btr2.Name Then
                                    Continue For
                                End If
                            Else
                                Continue For
                            End If
                        Else
                            If br2.IsDynamicBlock Then
                                Continue For
                            End If
                        End If

                        ' Both references must either carry attributes or not. When both do, the
                        ' names of their definitions must match.
                        If br1.AttributeCollection.Count > 0 Then
                            If br2.AttributeCollection.Count > 0 Then

                                Dim btr1 As BlockTableRecord
                                Dim btr2 As BlockTableRecord
                                ' After the dynamic check above, br2's dynamic state equals br1's,
                                ' so testing br2 picks the same kind of definition for both
                                ' references.
                                If br2.IsDynamicBlock Then
                                    btr1 = tr.GetObject(br1.DynamicBlockTableRecord, OpenMode.ForRead)
                                    btr2 = tr.GetObject(br2.DynamicBlockTableRecord, OpenMode.ForRead)
                                Else
                                    btr1 = tr.GetObject(br1.BlockTableRecord, OpenMode.ForRead)
                                    btr2 = tr.GetObject(br2.BlockTableRecord, OpenMode.ForRead)
                                End If

                                If btr1.Name <> btr2.Name Then
                                    Continue For
                                End If
                            Else
                                Continue For
                            End If
                        Else
                            If br2.AttributeCollection.Count > 0 Then
                                Continue For
                            End If
                        End If
                    End If

                    Dim IsDuplicate As Boolean = True
                    ' Conditions are compared position by position, so order matters: [A, B]
                    ' against [B, A] does not match even with the same content. The counts are
                    ' already equal, so Conditions(i) is in range.
                    For i As Integer = 0 To opt.Conditions.Count - 1
                        Dim cond As PropertyOptCond = opt.Conditions(i)
                        Dim selCond As PropertyOptCond = Conditions(i)
                        ' Rule is compared after ToLower, so "ABC" and "abc" match. The property
                        ' name and OptValue are compared as they stand.
                        If cond.Rule.ToLower <> selCond.Rule.ToLower OrElse cond.SelProperty.Name <> selCond.SelProperty.Name OrElse cond.OptValue <> selCond.OptValue Then
                            IsDuplicate = False
                            Exit For
                        End If
                    Next

                    If IsDuplicate Then
                        If CheckDistance Then
                            ' If the group check fails, the loop continues, so a later candidate
                            ' in the list can still be returned.
                            If DwgTools.GroupInPlaceOptionLabels(ps, Ent, opt.Ent) Then
                                Return opt
                            End If
                        Else
                            Return opt
                        End If
                    End If
                Next
            End Using

            LogService._logger.LogInformation(String.Format("{0}.{1} END", "PropertyOpt", "FindDuplicate"), Nothing)
            Return Nothing
        End Function

        Public Property Element As ElementModel
            Get
                Return GetValue(ElementProperty)
            End Get
            Set(value As ElementModel)
                SetValue(ElementProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Both collections are created here so FindDuplicate can read Conditions.Count on any
        ''' option built by this constructor. Ent defaults to Nothing, and FindDuplicate reads its
        ''' type, so Ent must be assigned before that call.
        ''' </summary>
        Public Sub New(Optional _ent As Entity = Nothing)
            Ent = _ent
            Properties = New ObservableCollection(Of PropertyModel)
            Conditions = New ObservableCollection(Of PropertyOptCond)
        End Sub
        Public Shared ReadOnly PropertiesProperty As DependencyProperty = DependencyProperty.Register("Properties", GetType(ObservableCollection(Of PropertyModel)), GetType(PropertyOpt))

        Public Property Properties() As ObservableCollection(Of PropertyModel)
            Get
                Return GetValue(PropertiesProperty)
            End Get
            Set(value As ObservableCollection(Of PropertyModel))
                SetValue(PropertiesProperty, value)
            End Set
        End Property

        Public Shared ConditionsProperty As DependencyProperty = DependencyProperty.Register("Conditions", GetType(ObservableCollection(Of PropertyOptCond)), GetType(PropertyOpt))

        Public Property Conditions() As ObservableCollection(Of PropertyOptCond)
            Get
                Return GetValue(ConditionsProperty)
            End Get
            Set(value As ObservableCollection(Of PropertyOptCond))
                SetValue(ConditionsProperty, value)
            End Set
        End Property

#Region "Element"

        Public Shared ElementProperty As DependencyProperty = DependencyProperty.Register("Element", GetType(ElementModel), GetType(PropertyOpt))

#End Region
    End Class
End Namespace
