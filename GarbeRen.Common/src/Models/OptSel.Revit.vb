Namespace Models

    Partial Public Class OptSel

        ''' <summary>
        ''' True for a selection that carries only a code, such as a group's key characters added
        ''' beside its chosen option: it belongs to no option group.
        ''' </summary>
        Public ReadOnly Property CodeOnly As Boolean
            Get
                Return OptGroup Is Nothing
            End Get
        End Property

    End Class

End Namespace
