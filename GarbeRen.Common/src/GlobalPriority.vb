''' <summary>
''' Chooses whether a run processes option sets only, lot jobs only, both in either order, or no
''' priority.
''' </summary>
Public Enum GlobalPriority
    Only_process_Option_Sets = 1
    Only_process_Lot_Jobs = 2
    Run_option_sets_first_And_then_lot_jobs = 3
    Run_lot_jobs_first_And_then_option_sets = 4
    No_priority = 5
End Enum
