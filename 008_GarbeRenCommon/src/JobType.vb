''' <summary>
''' Values start at 1, so a default of 0 matches no member.
''' </summary>
Public Enum JobType
    Lot = 1
    PublishAcad = 2
    MasterSet = 3
End Enum
