Imports System.Globalization
Imports System.IO
Imports Mono.Data.Sqlite
Imports Newtonsoft.Json

''' <summary>
''' These are the shapes of the JSON returned by GenerateTickets and GenerateAuditoria; property
''' names become the JSON keys.
''' </summary>
Public Class PdvOrders_Structures

    Public Class ticket
        Public Property establecimiento As String
        Public Property numero As Long
        Public Property fecha As String
        Public Property total As Decimal
        Public Property cancelado As Boolean
    End Class

    Public Class auditoria
        Public Property establecimiento As String
        Public Property fecha As String
        Public Property tickets As Integer
        Public Property cancelados As Integer
        Public Property total As Decimal
    End Class

    Public Class TicketsInternal
        Public Property status As String
        Public Property msg As String
        ''' <summary>
        ''' Left Nothing when reading fails, so it serializes as null beside status "500".
        ''' </summary>
        Public Property ticketsResponse As List(Of ticket)
    End Class

    '// audResponse lleva la auditoria, o el mensaje del error cuando status no es "200".
    Public Class auditoriaInternal
        Public Property status As String
        Public Property audResponse As Object
    End Class

End Class

Public Class PdvTickets

    '// fecha: "today" o yyyyMMdd.
    Public Function GenerateTickets(ByVal fecha As String) As String
        ' No exception leaves this method: any error becomes status "500" with its message, and
        ' success is "200" with the list, which may be empty.
        Dim resp As New PdvOrders_Structures.TicketsInternal
        Try
            resp.ticketsResponse = PdvDatos.LeerTickets(fecha)
            resp.status = "200"
            resp.msg = "OK"
        Catch ex As Exception
            resp.status = "500"
            resp.msg = ex.Message
        End Try
        Return JsonConvert.SerializeObject(resp)
    End Function

End Class

Public Class PdvAud

    Public Function GenerateAuditoria(ByVal fecha As String, ByVal bolFlag As Boolean) As String
        Dim resp As New PdvOrders_Structures.auditoriaInternal
        Try
            ' Cancelled tickets are counted separately and left out of the total; for example,
            ' totals 10 and 20 plus a cancelled 5 give tickets 2, cancelados 1 and total 30.
            Dim tickets = PdvDatos.LeerTickets(fecha)
            Dim validos = tickets.Where(Function(t) Not t.cancelado).ToList()
            ' fecha is echoed as given, so it can be the literal "today" instead of a date.
            resp.audResponse = New PdvOrders_Structures.auditoria With {
                .establecimiento = mStrEstablecimiento,
                .fecha = fecha,
                .tickets = validos.Count,
                .cancelados = tickets.Count - validos.Count,
                .total = validos.Sum(Function(t) t.total)}
            resp.status = "200"
        Catch ex As Exception
            resp.status = "500"
            resp.audResponse = ex.Message
        End Try
        Return JsonConvert.SerializeObject(resp)
    End Function

End Class

'// Lee la tabla Tickets de la base del PDV para el establecimiento configurado.
Friend Module PdvDatos

    Public Function LeerTickets(ByVal fecha As String) As List(Of PdvOrders_Structures.ticket)
        ' "today" takes the local date; any other value must be exactly yyyyMMdd, or ParseExact
        ' throws FormatException, which both callers turn into status "500".
        Dim dia As Date = If(fecha = "today", Date.Today, Date.ParseExact(fecha, "yyyyMMdd", CultureInfo.InvariantCulture))
        Dim lista As New List(Of PdvOrders_Structures.ticket)

        '// Como una instancia vacia de SQL Server es la local, sin Instancia se usa pdv.db.
        Using cn As New SqliteConnection("Data Source=" & Path.Combine(mPathAppDocs, If(mStrPdvSvrSQL = "", "pdv.db", mStrPdvSvrSQL)))
            cn.Open()
            ' date(Fecha) compares only the day part, so Fecha must be stored in a form SQLite's
            ' date() understands, such as yyyy-MM-dd HH:mm:ss; rows come in ticket number order.
            Using cmd As New SqliteCommand("SELECT Establecimiento, Ticket, Fecha, Total, Cancelado FROM Tickets WHERE Establecimiento = @est AND date(Fecha) = @dia ORDER BY Ticket", cn)
                cmd.Parameters.AddWithValue("@est", mStrEstablecimiento)
                cmd.Parameters.AddWithValue("@dia", dia.ToString("yyyy-MM-dd"))
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        ' Any non-zero Cancelado value counts as cancelled.
                        lista.Add(New PdvOrders_Structures.ticket With {
                            .establecimiento = dr.GetString(0),
                            .numero = dr.GetInt64(1),
                            .fecha = dr.GetString(2),
                            .total = dr.GetDecimal(3),
                            .cancelado = dr.GetInt64(4) <> 0})
                    End While
                End Using
            End Using
        End Using

        Return lista
    End Function

End Module
