' Carries a license state for callers; each flag is a separate settable field, and IsBlocked is
' derived from three of them.
Namespace Services

    Public NotInheritable Class LicenseStatus
        Public Property IsLicensed As Boolean
        Public Property IsTrial As Boolean
        Public Property IsExpired As Boolean
        Public Property IsClockRollback As Boolean
        Public Property IsServerBlocked As Boolean
        Public Property IsFirstRun As Boolean
        Public Property DaysRemaining As Integer
        Public Property CustomerName As String
        Public Property LicenseId As String
        Public Property ExpiryDate As Date?
        Public Property Message As String
        Public Property MachineCode As String
        Public ReadOnly Property IsBlocked As Boolean
            Get
                ' IsTrial and IsLicensed play no part here, so a trial or licensed state can still
                ' report blocked.
                Return IsExpired OrElse IsClockRollback OrElse IsServerBlocked
            End Get
        End Property
    End Class

End Namespace
