Module VarsTickets

    '// mTicketDate: se envian los tickets del dia elegido en FrmDate (mDate, yyyyMMdd).
    Public mTicketDate As Boolean = False
    Public mCancelDate As Boolean = False
    Public mDate As String = String.Empty

End Module
