' Batch option modes: adding or removing options by editing (1) or by copying (2).
Namespace Views
Public Enum BatchOptionType
    BatchEditAddRemoveOption = 1
    BatchCopyAddRemoveOption = 2
End Enum
End Namespace
