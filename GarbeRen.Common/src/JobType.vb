''' <summary>
''' Values start at 1, so a default of 0 matches no member.
''' </summary>
Public Enum JobType
    Lot = 1
    PublishAcad = 2
    MasterSet = 3
    ' The Revit add-in's QC option-set and multifamily jobs, numbered as in GarbeRen.DataIsolation's JobType.
    QcMasterSet = 4
    Multifamily = 5
End Enum
