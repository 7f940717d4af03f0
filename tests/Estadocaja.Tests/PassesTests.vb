''' <summary>
''' Runs the program's passes as Main does, against the stand-ins that stubs/start prepares, and
''' checks the rows written against figures worked out by hand from the sample data in stubs/data.
''' Parkings: 1 central views, 3 SQL Server equipment ('Equinsa'), 5 MySQL equipment ('ImasDtres'),
''' 4 wrong password, 6 unreachable, 7 inactive, 8 'S.L'.
''' </summary>
Public Class PassesTests

    <Fact>
    Public Sub TodayStatusIsWrittenForEachBranch()
        Module1.buscar_parkings()
        ' Central views: every vista_estado_caja row of the parking counts.
        Expect(Written("estado_admin", 1), "total", 30, "rotacion", 30, "facturado", 760.75, "frotacion", 760.75, "abonos", 20, "media", 45.5,
               "total_cobrar", 910, "cobrado", 700, "pendiente", 210, "pendiente_caja", 100, "pendiente_trans", 60, "pendiente_banco", 50, "estado", "DESCONOCIDO")
        ' rotacion is the count of rotation cars present, not the rotation amount.
        Expect(Written("estado_admin", 3), "total", 5, "rotacion", 3, "reserva", 1, "abonado_reserva", 1, "facturado", 85.5, "efectivo", 12.5, "tarjeta", 53,
               "otros", 20, "caja", 12.5, "atm", 53, "abonos", 4, "media", 36.25, "total_cobrar", 145, "cobrado", 60, "pendiente", 85, "pendiente_caja", 15,
               "pendiente_trans", 40, "pendiente_banco", 30, "frotacion", 40.5, "frotacion_apps", 10.5, "PlazasTotales", 150, "estado", "COMPLETO", "tickets", 3)
        ' The Spanish and the English subscription renewals are left out of frotacion.
        Expect(Written("estado_admin", 5), "total", 4, "rotacion", 3, "abonado_reserva", 1, "facturado", 103, "efectivo", 15, "tarjeta", 38, "otros", 50,
               "caja", 58, "atm", 45, "abonos", 4, "media", 42.5, "total_cobrar", 170, "cobrado", 50, "pendiente", 120, "pendiente_caja", 50,
               "pendiente_banco", 70, "frotacion", 23, "frotacion_apps", 7.5, "PlazasTotales", 120, "estado", "LIBRE", "tickets", 4)
    End Sub

    <Fact>
    Public Sub ThisMonthTakingsAddTheBookingsLessEachOperatorsShare()
        Module1.buscar_parkings()
        Dim month As Date = Today
        ' Bookings: ElParking 100 less 15% and the central view's TelPark 200 less 15%.
        Expect(Written("estado_admin_mes", 1, month), "facturado", InMonth(month, 0, 350, 10, 70), "abonados", 0, "frotacion", InMonth(month, 0, 150, 10, 70), "reservas", 255)
        ' Centro Sur has no imasdtres_id, so its central-view TelPark booking has no row to go to.
        Expect(Written("estado_admin_mes", 2, month), "reservas", 0)
        ' Bookings: Parclick 50 less 18% and TelPark 20 less 15%; app rotation from entsal.
        Expect(Written("estado_admin_mes", 3, month), "facturado", InMonth(month, 0, 65.5, 1, 12, 10, 30), "abonados", 145,
               "frotacion", InMonth(month, 0, 20.5, 1, 7, 10, 30), "rotacion_apps", InMonth(month, 0, 10.5, 1, 3), "reservas", 58)
        Expect(Written("estado_admin_mes", 5, month), "facturado", InMonth(month, 0, 103, 1, 52, 10, 9), "abonados", 170,
               "frotacion", InMonth(month, 0, 23, 1, 12, 10, 9), "rotacion_apps", InMonth(month, 0, 7.5, 1, 2), "reservas", 0)
    End Sub

    <Fact>
    Public Sub DailyHistoryCoversTheLastTenDaysAndARerunReplacesThem()
        Module1.buscar_parkings_historico()
        Dim secondRun As DateTime = Now.AddSeconds(-1)
        Module1.buscar_parkings_historico()
        Dim rewritten As DataTable = Query("SELECT idparking, COUNT(*) AS dias, MIN(fecha) AS desde, MAX(fecha) AS hasta FROM estado_admin_historico WHERE ultima_actualizacion >= @p0 GROUP BY idparking ORDER BY idparking", secondRun)
        ' 4 refuses the login and 6 can't be reached: they get no day, and 6 keeps the one stored before.
        Assert.Equal({1, 2, 3, 5}, rewritten.Rows.Cast(Of DataRow).Select(Function(r) CInt(r(0))))
        For Each days As DataRow In rewritten.Rows
            Expect(days, "dias", 10, "desde", Today.AddDays(-10).ToString(), "hasta", Today.AddDays(-1).ToString())
        Next
        Dim yesterday As Date = Today.AddDays(-1)
        Expect(Written("estado_admin_historico", 6, yesterday), "facturado", 40, "tickets", 3)
        Expect(Written("estado_admin_historico", 1, yesterday), "total", 10, "rotacion", 10, "facturado", 300, "frotacion", 300)
        ' The cars present now are not yesterday's.
        Expect(Written("estado_admin_historico", 3, yesterday), "total", 0, "rotacion", 0, "reserva", 0, "abonado_reserva", 0, "facturado", 12, "frotacion", 12,
               "frotacion_apps", 3, "PlazasTotales", 150, "tickets", 2)
        ' The French subscription renewal is left out of frotacion, and the stay with two products counts once.
        Expect(Written("estado_admin_historico", 5, yesterday), "total", 0, "facturado", 52, "frotacion", 12, "PlazasTotales", 120, "tickets", 2)
        Expect(Written("estado_admin_historico", 3, Today.AddDays(-10)), "facturado", 30, "tickets", 1)
    End Sub

    <Fact>
    Public Sub MonthlyHistoryCoversFromTheMonthOfTenDaysAgo()
        Module1.buscar_parkings_historico_mensual()
        Dim month As Date = Today.AddDays(-10)
        Do
            Dim current As Boolean = month.Month = Today.Month
            Expect(Written("estado_admin_mes", 1, month), "facturado", InMonth(month, 0, 350, 10, 70), "abonados", InMonth(month, 0, 200),
                   "frotacion", InMonth(month, 0, 150, 10, 70), "rotacion_apps", 0, "reservas", If(current, 255, 0))
            Expect(Written("estado_admin_mes", 3, month), "facturado", InMonth(month, 0, 65.5, 1, 12, 10, 30), "abonados", 145,
                   "frotacion", InMonth(month, 0, 20.5, 1, 7, 10, 30), "rotacion_apps", InMonth(month, 0, 10.5, 1, 3), "reservas", If(current, 58, 0))
            Expect(Written("estado_admin_mes", 5, month), "facturado", InMonth(month, 0, 103, 1, 52, 10, 9), "abonados", 170,
                   "frotacion", InMonth(month, 0, 23, 1, 12, 10, 9), "rotacion_apps", InMonth(month, 0, 7.5, 1, 2), "reservas", If(current, 32, 0))
            If current Then Exit Do
            month = month.AddMonths(1)
        Loop
    End Sub

    <Fact>
    Public Sub ParkingsThatFailOrAreLeftOutGetNoRowWhileTheOthersAreWritten()
        Dim printed As New StringWriter()
        Dim previous As TextWriter = Console.Out
        Console.SetOut(printed)
        Try
            Module1.buscar_parkings()
        Finally
            Console.SetOut(previous)
        End Try
        Assert.Contains("[ERROR EQUINSA-DIA] Parking ID: 4. Fallo en la función." & Environment.NewLine & "Detalle: Login failed for user 'saga_user'", printed.ToString())
        Assert.Contains("[ERROR IMASD-DIA] Parking ID: 6.", printed.ToString())
        ' 4 refuses the login, 6 can't be reached, 7 is inactive and 8 is an S.L.
        Assert.Equal({1, 2, 3, 5}, Query("SELECT idparking FROM estado_admin ORDER BY idparking").Rows.Cast(Of DataRow).Select(Function(r) CInt(r(0))))
    End Sub

    ''' <summary>Sum of the amounts (days ago, amount, ...) whose day falls in the month of the given date.</summary>
    Private Shared Function InMonth(month As Date, ParamArray daysAndAmounts As Double()) As Double
        Dim total As Double = 0
        For i As Integer = 0 To daysAndAmounts.Length - 1 Step 2
            Dim day As Date = Today.AddDays(-daysAndAmounts(i))
            If day.Month = month.Month AndAlso day.Year = month.Year Then total += daysAndAmounts(i + 1)
        Next
        Return total
    End Function

    ''' <summary>The one row of a parking in a table: today's, the day's, or the month's.</summary>
    Private Shared Function Written(table As String, idparking As Integer, Optional day As Date = Nothing) As DataRow
        Dim filter As String = If(table = "estado_admin", "", If(table = "estado_admin_mes", " AND mes = @p1 AND anio = @p2", " AND fecha = @p3"))
        Dim rows As DataTable = Query("SELECT * FROM " & table & " WHERE idparking = @p0" & filter, idparking, day.Month, day.Year, day)
        Assert.Equal(1, rows.Rows.Count)
        Return rows.Rows(0)
    End Function

    Private Shared Function Query(sql As String, ParamArray values As Object()) As DataTable
        Dim result As New DataTable()
        Using connection As New SqlConnection(ConfigurationManager.ConnectionStrings("DratetorConnectionString").ConnectionString)
            connection.Open()
            Using command As New SqlCommand(sql, connection)
                For i As Integer = 0 To values.Length - 1
                    If sql.Contains("@p" & i) Then command.Parameters.AddWithValue("@p" & i, values(i))
                Next
                result.Load(command.ExecuteReader())
            End Using
        End Using
        Return result
    End Function

    ''' <summary>Compares columns of a written row: (column, value, ...), numbers to the cent.</summary>
    Private Shared Sub Expect(row As DataRow, ParamArray columnsAndValues As Object())
        For i As Integer = 0 To columnsAndValues.Length - 1 Step 2
            Dim column As String = CStr(columnsAndValues(i)), wanted As Object = columnsAndValues(i + 1)
            If TypeOf wanted Is String Then
                Assert.Equal(CStr(wanted), row(column).ToString())
            Else
                Assert.True(Math.Abs(CDbl(wanted) - CDbl(row(column))) < 0.005, column & " of parking " & row("idparking").ToString() & ": " & row(column).ToString() & ", wanted " & wanted.ToString())
            End If
        Next
    End Sub
End Class
