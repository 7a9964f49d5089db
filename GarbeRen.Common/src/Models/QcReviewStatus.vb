Namespace Models

    ''' <summary>
    ''' Review state of a QC option set; stored in garberen.xml by name.
    ''' </summary>
    Public Enum QcReviewStatus
        NeedsReview = 0
        [New]
        Draft
        NotChecked
        Reviewed
        Verified
        RecheckRequired
        Ignored
    End Enum

End Namespace
