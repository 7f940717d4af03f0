' Collects parking occupancy, billing and subscription figures and stores them in the central SQL
' Server database. Figures come either from central views or from each parking's own SQL Server or
' MySQL database, chosen per parking. Main runs three passes in order: today's snapshot plus the
' current month, a day-by-day history for the last ten days, then a month-by-month history from
' the month of ten days ago up to now. Each pass reads the active parkings from the central
' parking table, starts one task per parking and waits for all of them. Booking and app-rotation
' totals come from a separate MySQL source, are loaded once per pass into a DataTable and are
' matched to parkings by imasdtres_id.
Imports Microsoft.Data.SqlClient
Imports MySqlConnector
Imports System.Configuration

Module Module1

    ''' <summary>
    ''' Only buscar_parkings assigns this shared field; the other methods declare their own local
    ''' myCommand.
    ''' </summary>
    Private myCommand As SqlCommand
    ''' <summary>
    ''' A SQL CASE expression that is spliced into the MySQL payment queries. It labels a payment
    ''' product 'Abono' when its lowercased ppr_pr_desc matches any LIKE pattern, and 'Estancia'
    ''' otherwise. Callers count as rotation every row whose label is not 'abono'/'Abono'. Adding a
    ''' pattern here therefore moves the matching payments out of the rotation amount in the daily,
    ''' monthly and historical MySQL queries at once. A NULL description makes every LIKE unknown,
    ''' so it falls through to 'Estancia'.
    ''' </summary>
    Private ReadOnly Property SqlFiltroAbonos As String
        Get
            ' Each pattern has the form '%a%b%', so both fragments must appear and in that order.
            ' That is why some pairs of fragments are listed twice, once in each order.
            Return " CASE WHEN LOWER(ppr_pr_desc) LIKE '%actualiza%suscrip%' " &
            "OR LOWER(ppr_pr_desc) LIKE '%actualitza%subscrip%' " &
            "OR LOWER(ppr_pr_desc) LIKE '%actualisa%subscrip%' " &
            "OR LOWER(ppr_pr_desc) LIKE '%actualiza%subscrici%' " &
            "OR LOWER(ppr_pr_desc) LIKE '%harpidetz%egunerat%' " &
            "OR LOWER(ppr_pr_desc) LIKE '%egunerat%harpidetz%' " &
            "OR LOWER(ppr_pr_desc) LIKE '%subscrip%updat%' " &
            "OR LOWER(ppr_pr_desc) LIKE '%updat%subscrip%' " &
            "OR LOWER(ppr_pr_desc) LIKE '%actualisa%abonnement%' " &
            "OR LOWER(ppr_pr_desc) LIKE '%mise%abonnement%' " &
            "OR LOWER(ppr_pr_desc) LIKE '%renouvel%abonnement%' " &
            "OR LOWER(ppr_pr_desc) LIKE '%abo%aktualis%' " &
            "OR LOWER(ppr_pr_desc) LIKE '%aggiornament%abbonament%' " &
            "OR LOWER(ppr_pr_desc) LIKE '%atualiza%assinatura%' " &
            "OR LOWER(ppr_pr_desc) LIKE '%atualiza%subscri%' " &
            "OR LOWER(ppr_pr_desc) LIKE '%actualiza%abonament%' " &
            "OR LOWER(ppr_pr_desc) LIKE '%обновл%подписк%' " &
            "OR LOWER(ppr_pr_desc) LIKE '%актуализ%подписк%' " &
            "OR LOWER(ppr_pr_desc) LIKE '%obnovl%podpisk%' THEN 'Abono' ELSE 'Estancia' END "
        End Get
    End Property

    ''' <summary>
    ''' The passes run strictly one after another, and each returns only after all its parking tasks
    ''' have finished. estado_admin is written only by the first pass. The current-month rows of
    ''' estado_admin_mes written by the first pass are rewritten by the last one.
    ''' </summary>
    Sub Main()
        ' Ejecutar la actualización del estado del día y del mes en curso
        Console.WriteLine("Iniciando la búsqueda de datos de parkings (Diaria/Mes en curso)...")
        buscar_parkings()
        Console.WriteLine("Proceso de búsqueda de parkings diario/mes en curso finalizado.")

        ' Ejecutar el proceso histórico
        Console.WriteLine("Iniciando la búsqueda de datos de parkings (Diaria de 2025)...")
        buscar_parkings_historico()
        Console.WriteLine("Proceso de búsqueda de parkings Diaria de 2025.")

        Console.WriteLine("Iniciando la búsqueda de datos de parkings (Mensual de 2025)...")
        buscar_parkings_historico_mensual()
        Console.WriteLine("Proceso de búsqueda de parkings Mensual de 2025 finalizado.")
    End Sub

#Region "Diaria mes en curso"
    ''' <summary>
    ''' Writes today's estado_admin row and the current month's estado_admin_mes row for every
    ''' active parking whose name does not contain 'S.L'. Both MySQL tables are loaded once, before
    ''' the parking loop, and every task only reads them. dtResultados holds month rotacion and
    ''' reservas per id_parking, and dtresultados_dia holds today's rotacion. For a remote parking
    ''' the daily call runs first, because it returns the subscription amount to collect and that
    ''' amount is passed into the monthly call.
    ''' </summary>
    Sub buscar_parkings()
        'RECUPERAMOS DE VELMEREN EL NUMERO DE COCHES DE ROTACION Y EL IMPORTE DE LAS RESERVAS DE ESTE MES PARA COMPARAR EL IMPORTE FACTURADO EN EL SOFTWARE EQUINSA O SABER SI EN IMASDTRES SE ESTAN COBRANDO ABONOS EN VEZ DE TICKETS VENTA DIFERIDA
        Dim dtResultados As DataTable = ObtenerDatosReservasYRotaciones(Year(Now), Month(Now))
        ' Both tables are loaded before the central connection is opened, and outside any Try. If
        ' either MySQL query fails, the exception is not caught anywhere in this module, so the
        ' run stops before any parking is processed.
        Dim dtresultados_dia As DataTable = ObtenerDatosReservasYRotaciones_dia()
        Using myConnectionCentral As New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("DratetorConnectionString").ConnectionString)
            Dim myReader As SqlDataReader
            Try
                myConnectionCentral.Open()
                ' The reader stays open on this connection while the loop starts tasks. Without
                ' MARS a SqlConnection cannot run a second command while a reader is open, so
                ' every task opens its own connections.
                myCommand = New SqlCommand("Select * from parking where activo=1 and nombre not like '%S.L%' order by nombre", myConnectionCentral)
                myReader = myCommand.ExecuteReader()
            Catch ex As Exception
                Console.ForegroundColor = ConsoleColor.Red
                Console.WriteLine("[ERROR CRÍTICO] Fallo al abrir o leer la tabla 'parking' en la base de datos central.")
                Console.WriteLine("Detalle: " & ex.Message)
                Console.ResetColor()
                ' Leaves this pass without writing anything for any parking. Main still goes on to
                ' the two historical passes.
                Return
            End Try

            ' One task per parking. The tasks run concurrently, and each one writes its results
            ' through its own central connections.
            Dim tasks As New List(Of Task)() ' Creamos una lista para almacenar las tareas
            While myReader.Read()
                Dim idparking As Integer = myReader("idparking")
                Dim nombre As String = myReader("nombre").ToString()
                ' A NULL connectionstring2 selects the central-view branch. Any other value, even
                ' an empty string, selects the remote-database branch. There the column's own text
                ' is not used, and the connection is built from ip, bbdd_user and bbdd_pass.
                Dim connectionstring2 As String = If(IsDBNull(myReader("connectionstring2")), Nothing, myReader("connectionstring2").ToString())
                Dim equipos As String = myReader("equipos").ToString()
                ' imasdtres_id is the key into both MySQL tables, and NULL or empty becomes 0 at
                ' each call site. CInt throws on a non-numeric value; that lands in the task's
                ' catch and logs the parking. In the central branch the daily row has already been
                ' written by then.
                Dim imasdetres_id As String = If(IsDBNull(myReader("imasdtres_id")), Nothing, myReader("imasdtres_id").ToString())
                Dim ip As String = If(IsDBNull(myReader("ip")), Nothing, myReader("ip").ToString())
                Dim bbdd_user As String = If(IsDBNull(myReader("bbdd_user")), Nothing, myReader("bbdd_user").ToString())
                Dim bbdd_pass As String = If(IsDBNull(myReader("bbdd_pass")), Nothing, myReader("bbdd_pass").ToString())
                ' The task uses only the locals read from this row and never the reader. This lets
                ' the loop keep reading and close the reader while tasks are still running.
                Dim tarea As Task = Task.Run(Sub()
                                                 ' Carries the amount to collect returned by the
                                                 ' daily remote call into the monthly call. Only the
                                                 ' two remote branches use it.
                                                 Dim total_cobrar As Double = 0
                                                 If connectionstring2 Is Nothing Then
                                                     Try
                                                         ' The daily row is written before the month row. If
                                                         ' the daily step throws, the month step is skipped
                                                         ' for this parking and the error is logged below.
                                                         Buscar_datos_gb(idparking)
                                                         Buscar_datos_gb_mes(idparking, dtResultados, If(String.IsNullOrEmpty(imasdetres_id), 0, CInt(imasdetres_id)))
                                                         Console.ForegroundColor = ConsoleColor.Green
                                                         Console.WriteLine("[Centralizado] Parking: " & nombre & " (ID: " & idparking & ") procesado.")
                                                         Console.ResetColor()
                                                     Catch ex As Exception
                                                         Console.ForegroundColor = ConsoleColor.Red
                                                         Console.WriteLine("[ERROR - Centralizado] Parking: " & nombre & " (ID: " & idparking & ") Fallo en Buscar_datos_gb o mes.")
                                                         Console.WriteLine("Detalle: " & ex.Message)
                                                         Console.ResetColor()
                                                     End Try
                                                 Else
                                                     Try
                                                         ' equipos is compared exactly and case-sensitively.
                                                         ' A value that matches neither literal skips both
                                                         ' blocks, writes nothing, and is still logged as
                                                         ' processed.
                                                         If equipos = "Equinsa" Then
                                                             ' The host comes from ip plus a named instance, with
                                                             ' the catalog, the credentials from the parking row,
                                                             ' and a 300-second connect timeout.
                                                             Dim connectionEquinsa As String = "Server= " & ip & "\SAGA;User Id=" & bbdd_user & ";Password=" & bbdd_pass & ";Encrypt=True;TrustServerCertificate=True;Initial Catalog=saga;Persist Security Info=True;Connection Timeout=300"
                                                             ' One connection serves both calls. The daily
                                                             ' function opens it if it is closed, the monthly one
                                                             ' finds it already open, and Using closes it after
                                                             ' both.
                                                             Using myConn As New SqlConnection(connectionEquinsa)
                                                                 ' When the daily function fails it returns 0. The
                                                                 ' month row then stores 0 as this parking's amount
                                                                 ' to collect.
                                                                 total_cobrar = Buscar_datos_equinsa(idparking, myConn, dtresultados_dia)
                                                                 Buscar_datos_equinsa_mes(idparking, myConn, total_cobrar, dtResultados, If(String.IsNullOrEmpty(imasdetres_id), 0, CInt(imasdetres_id)))
                                                             End Using
                                                         ElseIf equipos = "ImasDtres" Then
                                                             ' MySQL connection string for the parking's remote
                                                             ' database, with a 120-second connect timeout. The
                                                             ' same connection serves the daily and monthly
                                                             ' calls.
                                                             Dim connectionString As String = "Server=" & ip & ";User ID=" & bbdd_user & ";Password=" & bbdd_pass & ";Persist Security Info=True;Database=3access;Connect Timeout=120"
                                                             Using myConn As New MySqlConnection(connectionString)
                                                                 ' idparking is passed as text and converted back to
                                                                 ' Integer when anadir_datos receives it.
                                                                 ' imasdtres_id is passed separately to look up
                                                                 ' today's app rotation.
                                                                 total_cobrar = Buscar_datos_imasdtres(idparking.ToString(), myConn, If(String.IsNullOrEmpty(imasdetres_id), 0, CInt(imasdetres_id)), dtresultados_dia)
                                                                 Buscar_datos_imasdtres_mes(idparking.ToString(), myConn, If(String.IsNullOrEmpty(imasdetres_id), 0, CInt(imasdetres_id)), total_cobrar, dtResultados)
                                                             End Using
                                                         End If
                                                         Console.ForegroundColor = ConsoleColor.Green
                                                         Console.WriteLine("[" & equipos & "] Parking: " & nombre & " (ID: " & idparking & ") procesado.")
                                                         Console.ResetColor()
                                                     Catch ex As Exception
                                                         Console.ForegroundColor = ConsoleColor.Red
                                                         Console.WriteLine("[ERROR FATAL - " & equipos & "] Parking: " & nombre & " (ID: " & idparking & " / IP: " & ip & ")")
                                                         Console.WriteLine("Detalle: " & ex.Message)
                                                         Console.ResetColor()
                                                     End Try
                                                 End If
                                             End Sub)
                tasks.Add(tarea)
            End While
            ' The reader is closed before waiting. The tasks never use this connection, so it only
            ' needs to stay open until the loop ends.
            myReader.Close()
            ' Blocks until every parking task has finished. Each task catches and logs its own
            ' failures, so one parking's error does not surface here.
            Task.WaitAll(tasks.ToArray())

        End Using
    End Sub


    ''' <summary>
    ''' Builds today's row for parkings without their own database from two central views.
    ''' vista_estado_caja gives the car count and billed amount, and vista_estado_abonados gives the
    ''' subscription figures. The car count goes into both total and rotacion, and the billed amount
    ''' into both facturado and frotacion. The payment-method, reservation, app, capacity and ticket
    ''' columns get 0, with estado DESCONOCIDO.
    ''' </summary>
    Sub Buscar_datos_gb(parking As Integer)
        Dim Rotacion, Plazas_ocupadas, Abonado_reserva, Plazas_reserva, Abonos, Tickets As Integer
        Dim Total_Facturado, Efectivo, Tarjeta, Otros, Caja, Atm, Media, Total_a_cobrar, Cobrado, Pendiente, Pendiente_caja, Pendiente_transferencia, Pendiente_cargo_en_cuenta As Double
        Rotacion = 0
        Plazas_ocupadas = 0
        Abonado_reserva = 0
        Plazas_reserva = 0
        Total_Facturado = 0

        Abonos = 0
        Media = 0
        Total_a_cobrar = 0
        Cobrado = 0
        Pendiente = 0
        Pendiente_caja = 0
        Pendiente_transferencia = 0
        Pendiente_cargo_en_cuenta = 0
        ' Each view is read over its own short-lived connection. No exception here is caught in
        ' this method; it reaches the task's catch in buscar_parkings, and nothing is written for
        ' the parking.
        Using myConnCentral As New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("DratetorConnectionString").ConnectionString)
            myConnCentral.Open()
            'BUSCA  LOS TOTALES PARA CADA PARKING
            Dim myCommand As SqlCommand = New SqlCommand("SELECT Parking AS Parking, SUM([Número total de coches]) AS [Número total de coches], SUM([Total facturado]) AS [Total facturado] FROM vista_estado_caja where idparking=@idparking GROUP BY Parking ORDER BY Parking", myConnCentral)
            myCommand.Parameters.AddWithValue("@idparking", parking)
            Dim myReader As SqlDataReader = myCommand.ExecuteReader
            While myReader.Read
                ' If the view yields more than one Parking group for this id, the values of the
                ' last group read are the ones kept.
                If Not IsDBNull(myReader("Número total de coches")) Then
                    Rotacion = myReader("Número total de coches")
                    Plazas_ocupadas = Rotacion
                End If
                If Not IsDBNull(myReader("Total facturado")) Then
                    Total_Facturado = myReader("Total facturado")
                End If
            End While
            myReader.Close()
        End Using

        'BUSCA LOS DATOS PARA CADA PARKING PARA LOS ABONOS
        Using myConnCentral As New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("DratetorConnectionString").ConnectionString)
            myConnCentral.Open()
            Dim myCommand As SqlCommand = New SqlCommand("SELECT [PARKING]," &
"[ABONOS]," &
"[MEDIA]," &
"[TOTAL A COBRAR]," &
"[COBRADO]," &
"[PENDIENTE]," &
"[PENDIENTE CAJA]," &
"[PENDIENTE TRANSFERENCIA]," &
"[PENDIENTE CARGO EN CUENTA] " &
"FROM [Dratetor].[dbo].[vista_estado_abonados] " &
"WHERE idparking=@idparking", myConnCentral)
            myCommand.Parameters.AddWithValue("@idparking", parking)
            Dim myReader As SqlDataReader = myCommand.ExecuteReader
            While myReader.Read

                ' Each column is reset to 0 on NULL inside the loop. If several rows come back,
                ' the last row decides every value, NULLs included.
                If Not IsDBNull(myReader("ABONOS")) Then
                    Abonos = myReader("ABONOS")
                Else
                    Abonos = 0
                End If

                If Not IsDBNull(myReader("MEDIA")) Then
                    Media = myReader("MEDIA")
                Else
                    Media = 0
                End If

                If Not IsDBNull(myReader("TOTAL A COBRAR")) Then
                    Total_a_cobrar = myReader("TOTAL A COBRAR")
                Else
                    Total_a_cobrar = 0
                End If

                If Not IsDBNull(myReader("COBRADO")) Then
                    Cobrado = myReader("COBRADO")
                Else
                    Cobrado = 0
                End If

                If Not IsDBNull(myReader("PENDIENTE")) Then
                    Pendiente = myReader("PENDIENTE")
                Else
                    Pendiente = 0
                End If

                If Not IsDBNull(myReader("PENDIENTE CAJA")) Then
                    Pendiente_caja = myReader("PENDIENTE CAJA")
                Else
                    Pendiente_caja = 0
                End If

                If Not IsDBNull(myReader("PENDIENTE TRANSFERENCIA")) Then
                    Pendiente_transferencia = myReader("PENDIENTE TRANSFERENCIA")
                Else
                    Pendiente_transferencia = 0
                End If

                If Not IsDBNull(myReader("PENDIENTE CARGO EN CUENTA")) Then
                    Pendiente_cargo_en_cuenta = myReader("PENDIENTE CARGO EN CUENTA")
                Else
                    Pendiente_cargo_en_cuenta = 0
                End If
            End While
            myReader.Close()
        End Using

        ' anadir_datos replaces the whole estado_admin row. Columns this branch cannot compute are
        ' therefore stored as 0, not kept from an earlier run.
        anadir_datos(parking, Rotacion, Plazas_ocupadas, Plazas_reserva, Abonado_reserva, Total_Facturado, Efectivo, Tarjeta, Otros, Caja, Atm, Abonos, Media, Total_a_cobrar, Cobrado, Pendiente, Pendiente_caja, Pendiente_transferencia, Pendiente_cargo_en_cuenta, Total_Facturado, 0, 0, "DESCONOCIDO", Tickets)
    End Sub

    ''' <summary>
    ''' Reads today's state from the parking's own SQL Server database in five queries on one
    ''' connection. They cover the day's charges with the vehicles present, the subscriptions in
    ''' force now, app rotation, the ticket count and the full/free state. It writes the
    ''' estado_admin row and returns the subscription amount to collect for the monthly call. The
    ''' ticket and full/free queries have their own catches, keeping 0 and DESCONOCIDO. A failure in
    ''' any other query skips the write and returns 0.
    ''' </summary>
    Function Buscar_datos_equinsa(idparking As Integer,
                          myConn As SqlConnection,
                          dtresultados_dia As DataTable) As Double
        Dim Plazas_ocupadas, PlazasTotales, Plazas_rotacion, Abonados, Plazas_reserva, Abonos As Integer
        Dim Facturado, Rotacion, Efectivo, Tarjeta, Otros, Caja, Atm, Media, Total_a_cobrar, Cobrado, Pendiente, Pendiente_caja, Pendiente_transferencia, Pendiente_cargo_en_cuenta, Frotacion_apps As Double
        Dim Completo As String = "DESCONOCIDO"
        Dim Tickets As Integer = 0
        Try
            ' The caller hands in a closed connection. Opening it only when it is closed lets the
            ' monthly call that follows reuse the open connection.
            If myConn.State = ConnectionState.Closed Then myConn.Open()

            ' The charges of the day are right-joined to coches, so with no cob rows dated today
            ' the query still returns the vehicle counts, with NULL amounts.
            Dim command As String = "SELECT " &
"(SELECT SUM([pla]) FROM [SAGA].[dbo].[zon]) as PlazasTotales, " &
"SUM(dbo.detcob.imptot) AS Facturado," &
"SUM(CASE WHEN [codtipcon]  not in (9) then dbo.detcob.imptot else 0 END) AS Rotacion, " &
" SUM(CASE WHEN codforpag in (0) then dbo.detcob.imptot else 0 END) AS Efectivo, " &
"SUM(CASE WHEN codforpag in (1,2,6) and mos not like '%Telpark%' " &
" then dbo.detcob.imptot else 0 END) AS Tarjeta, " &
"SUM(CASE WHEN codforpag not in (0,1,2,6) then dbo.detcob.imptot else 0 END) AS Otros, " &
"SUM(CASE WHEN tipapa =4 and mos not like '%Telpark%'  then dbo.detcob.imptot else 0 END) AS [Caja manual], " &
"SUM(CASE WHEN tipapa =7 and mos not like '%Telpark%'  then dbo.detcob.imptot else 0 END) AS [ATM], " &
"coches.Totales, coches.Rotacion, coches.Reservas, coches.Abonados " &
"FROM " &
" dbo.cob INNER JOIN dbo.detcob ON dbo.cob.codins = dbo.detcob.codins AND dbo.cob.cod = dbo.detcob.codcob " &
" INNER JOIN grupro on grupro.cod = detcob.codgrupro " &
"RIGHT JOIN (SELECT COUNT(dbo.proencir.codgrupro) AS Totales, " &
"SUM(CASE WHEN des LIKE  '%ROTACION%' or des LIKE '%EasyPark%'  THEN 1 ELSE 0 END) AS Rotacion, " &
"SUM(CASE WHEN des LIKE '%ABONO%' THEN 1 ELSE 0 END) AS Abonados, " &
"SUM(CASE WHEN des LIKE '%Reserva web%' or des like '%ElParking (bonos)%' THEN 1 ELSE 0 END) AS Reservas FROM dbo.proencir INNER JOIN " &
"dbo.grupro ON dbo.proencir.codgrupro = dbo.grupro.cod " &
"WHERE  (dbo.proencir.estpre = 3) AND (dbo.proencir.indestpag <> 1)) coches " &
" ON  (CONVERT(date,dbo.cob.fechor) =CONVERT(date,GETDATE())) " &
"GROUP BY  coches.Totales,coches.Rotacion,coches.Reservas, coches.Abonados"


            ' Efectivo, Tarjeta and Otros split detcob.imptot by codforpag: 0, then 1/2/6, then
            ' any other value. The card, Caja manual and ATM columns also leave out rows whose mos
            ' matches the excluded pattern or is NULL. So the three need not add up to Facturado.
            ' Example: 10 cash, 20 card and 5 card with a matching mos give Facturado 35, Efectivo
            ' 10, Tarjeta 20, Otros 0. Caja manual and ATM take tipapa 4 and 7 only.
            Dim sqlCmd As New SqlCommand(command, myConn) With {
                .CommandTimeout = 300
                }
            Dim myreader As SqlDataReader = sqlCmd.ExecuteReader
            While myreader.Read
                Facturado = If(Not IsDBNull(myreader("Facturado")), CDbl(myreader("Facturado")), 0)
                Rotacion = If(Not IsDBNull(myreader("Rotacion")), CDbl(myreader("Rotacion")), 0)
                Plazas_ocupadas = If(Not IsDBNull(myreader("Totales")), CInt(myreader("Totales")), 0)
                ' The second Rotacion column (coches.Rotacion, position 9) is the rotation car count.
                Plazas_rotacion = If(Not IsDBNull(myreader(9)), CInt(myreader(9)), 0)
                Abonados = If(Not IsDBNull(myreader("Abonados")), CInt(myreader("Abonados")), 0)
                Plazas_reserva = If(Not IsDBNull(myreader("Reservas")), CInt(myreader("Reservas")), 0)
                Efectivo = If(Not IsDBNull(myreader("Efectivo")), CDbl(myreader("Efectivo")), 0)
                Tarjeta = If(Not IsDBNull(myreader("Tarjeta")), CDbl(myreader("Tarjeta")), 0)
                Otros = If(Not IsDBNull(myreader("Otros")), CDbl(myreader("Otros")), 0)
                Caja = If(Not IsDBNull(myreader("Caja manual")), CDbl(myreader("Caja manual")), 0)
                Atm = If(Not IsDBNull(myreader("ATM")), CDbl(myreader("ATM")), 0)
                ' PlazasTotales sums pla over every zone row, not just rotation zones. The
                ' subquery repeats on each result row.
                PlazasTotales = If(Not IsDBNull(myreader("PlazasTotales")), CInt(myreader("PlazasTotales")), 0)

            End While
            myreader.Close()


            ' A subscription is in force when GETDATE() falls inside its renpro initra..fintra
            ' range and imppencob is above 1. COBRADO and PENDIENTE split TOTAL A COBRAR by
            ' whether codcobpen is set. The three PENDIENTE columns split the pending part by
            ' codforpag 0/1/2/6, 4 and 3. Example: periods of 50 and 30, with codcobpen set only
            ' on the first, give ABONOS 2, MEDIA 40, TOTAL 80, COBRADO 50, PENDIENTE 30.
            command = "SELECT COUNT(dbo.renpro.idepro) AS ABONOS, " &
            "AVG(dbo.renpro.imppencob) AS MEDIA, " &
            "SUM(dbo.renpro.imppencob) AS [TOTAL A COBRAR], " &
            "SUM(CASE WHEN codcobpen IS NOT NULL THEN dbo.renpro.imppencob ELSE 0 END) AS COBRADO,  " &
            "SUM(CASE WHEN codcobpen IS NULL THEN dbo.renpro.imppencob ELSE 0 END) AS PENDIENTE, " &
            "SUM(CASE WHEN (codcobpen IS NULL AND codforpag IN (0, 1, 2, 6)) THEN dbo.renpro.imppencob ELSE 0 END) AS [PENDIENTE CAJA],  " &
            "SUM(CASE WHEN (codcobpen IS NULL AND codforpag = 4) THEN dbo.renpro.imppencob ELSE 0 END) AS [PENDIENTE TRANSFERENCIA], " &
            "SUM(CASE WHEN (codcobpen IS NULL AND codforpag = 3) THEN dbo.renpro.imppencob ELSE 0 END) AS [PENDIENTE CARGO EN CUENTA] " &
            "FROM    dbo.renpro INNER JOIN dbo.proencir ON dbo.renpro.idepro = dbo.proencir.idepro " &
            "INNER JOIN dbo.cli ON dbo.proencir.codcli = dbo.cli.cod " &
            "WHERE imppencob>1 and  " &
            "(GETDATE() BETWEEN dbo.renpro.initra AND dbo.renpro.fintra)"

            ' This runs on the same open connection once the first reader has been closed. Without
            ' MARS only one reader can be open at a time, so each reader here is closed before the
            ' next command executes.
            Dim sql As New SqlCommand(command, myConn)
            myreader = sql.ExecuteReader
            While myreader.Read
                Abonos = If(Not IsDBNull(myreader("ABONOS")), CInt(myreader("ABONOS")), 0)
                Media = If(Not IsDBNull(myreader("MEDIA")), CDbl(myreader("MEDIA")), 0)
                Total_a_cobrar = If(Not IsDBNull(myreader("TOTAL A COBRAR")), CDbl(myreader("TOTAL A COBRAR")), 0)
                Cobrado = If(Not IsDBNull(myreader("COBRADO")), CDbl(myreader("COBRADO")), 0)
                Pendiente = If(Not IsDBNull(myreader("PENDIENTE")), CDbl(myreader("PENDIENTE")), 0)
                Pendiente_caja = If(Not IsDBNull(myreader("PENDIENTE CAJA")), CDbl(myreader("PENDIENTE CAJA")), 0)
                Pendiente_transferencia = If(Not IsDBNull(myreader("PENDIENTE TRANSFERENCIA")), CDbl(myreader("PENDIENTE TRANSFERENCIA")), 0)
                Pendiente_cargo_en_cuenta = If(Not IsDBNull(myreader("PENDIENTE CARGO EN CUENTA")), CDbl(myreader("PENDIENTE CARGO EN CUENTA")), 0)
            End While
            myreader.Close()

            ' App rotation for today sums entsal.imp in groups with codtipsop 16. It leaves out
            ' amounts of 500 or more and descriptions containing 'bonos' or 'reserva'. Example:
            ' 12, 8 and 600 give 20. With no matching rows the SUM comes back NULL and is stored
            ' as 0.
            command = "Select SUM([imp]) As rotacion " &
            "From [saga].[dbo].[entsal]  inner join grupro on entsal.codgrupro=grupro.cod and grupro.codtipsop=16 " &
            " Where [imp] < 500 And convert(date,fechor) = convert(date,getdate()) " &
            "And des Not Like '%bonos%' and des not like '%reserva%'"
            Dim cmdRotacion As New SqlCommand(command, myConn)
            myreader = cmdRotacion.ExecuteReader
            While myreader.Read
                Frotacion_apps = If(Not IsDBNull(myreader("rotacion")), CDbl(myreader("rotacion")), 0)
            End While
            myreader.Close()

            Try
                ' Counts joined charge/detail rows of document type 'S' dated today, outside
                ' groups whose description has ABONO. If it fails, Tickets stays 0 and the day's
                ' other figures are still written.
                Dim query As String = "SELECT COUNT(cob.codins) AS tickets " &
                            "FROM [saga].[dbo].[cob] inner join detcob on cob.cod=detcob.codcob " &
                            "inner join [grupro] on detcob.codgrupro=[grupro].cod " &
                            "where grupro.des not like '%ABONO%' and tipdoc='S' " &
                            "and CONVERT(date,fechor) = CONVERT(date,GETDATE())"
                Using cmd As New SqlCommand(query, myConn)
                    Dim result = cmd.ExecuteScalar()
                    If result IsNot Nothing AndAlso Not DBNull.Value.Equals(result) Then
                        Tickets = Convert.ToInt32(result)
                    End If
                End Using
            Catch ex As Exception
                ' No actualiza tickets o ignora el error
            End Try

            Try
                ' COMPLETO when the rotation zones' occupied places reach their capacity and that
                ' capacity is above 0. Otherwise the newest inc record with code 159, 160, 7 or 8
                ' decides: 159/160 give COMPLETO, 7/8 give LIBRE, and no such record gives LIBRE.
                ' Example: 100 of 100 places gives COMPLETO. 80 of 100 with a latest code of 160
                ' also gives COMPLETO.
                Dim query As String = "SELECT " &
                                        "CASE " &
                                        "WHEN SUM(ISNULL([plazon].[plaocu], 0)) >= SUM(ISNULL([plazon].[pla], 0)) " &
                                        "AND SUM(ISNULL([plazon].[pla], 0)) > 0 THEN 'COMPLETO' " &
                                        "WHEN (SELECT TOP (1) CASE WHEN codtipinc IN (159, 160) THEN 'COMPLETO' ELSE 'LIBRE' END FROM [SAGA].[dbo].[inc] WHERE codtipinc IN (159, 160, 7, 8) ORDER BY fechor DESC) = 'COMPLETO' THEN 'COMPLETO' ELSE 'LIBRE' END AS Completo " &
                                        "FROM " &
                                        "[saga].[dbo].[plazon] " &
                                        "INNER JOIN [saga].[dbo].[zon] ON [plazon].[cod] = [zon].[cod] " &
                                        "WHERE [zon].[des] LIKE '%ROTACION%';"

                Using cmd As New SqlCommand(query, myConn)
                    Dim result = cmd.ExecuteScalar()
                    If result IsNot Nothing AndAlso Not DBNull.Value.Equals(result) Then
                        Completo = result.ToString()
                    End If
                End Using
            Catch ex As Exception
                ' No actualiza Completo o ignora el error
            End Try

            ' Argument position decides the column. The car count Plazas_rotacion goes to
            ' rotacion, Abonados goes to abonado_reserva, and the amount Rotacion goes to
            ' frotacion.
            anadir_datos(idparking, Plazas_ocupadas, Plazas_rotacion, Plazas_reserva, Abonados, Facturado, Efectivo, Tarjeta, Otros, Caja, Atm, Abonos, Media, Total_a_cobrar, Cobrado, Pendiente, Pendiente_caja, Pendiente_transferencia, Pendiente_cargo_en_cuenta, Rotacion, Frotacion_apps, PlazasTotales, Completo, Tickets)

            ' The return value reaches buscar_parkings, which stores it in the month row.
            ' anadir_datos catches its own errors, so this value is returned even when the row
            ' could not be written.
            Buscar_datos_equinsa = Total_a_cobrar

        Catch ex As Exception
            Console.ForegroundColor = ConsoleColor.Yellow
            Console.WriteLine("[ERROR EQUINSA-DIA] Parking ID: " & idparking & ". Fallo en la función.")
            Console.WriteLine("Detalle: " & ex.Message)
            Console.ResetColor()
            ' This catch also covers a failed Open. anadir_datos was not called, so the parking's
            ' previous estado_admin row stays as it was.
            Return 0 ' Devolvemos 0 para que no interrumpa el flujo.
        End Try
    End Function

    ''' <summary>
    ''' Does the daily work for parkings on a remote MySQL database. It sums today's payments and
    ''' reads the vehicles present and the active subscriptions. App rotation comes from
    ''' dtresultados_dia, and tickets and full/free state come from two optional queries.
    ''' Reservations are always 0 on this branch. As in the SQL Server version, a failure outside
    ''' the optional queries skips the write and returns 0.
    ''' </summary>
    Public Function Buscar_datos_imasdtres(parking As String, myconn As MySqlConnection, imasdetres_id As Integer, dtresultados_dia As DataTable) As Double
        Dim Plazas_ocupadas, Plazas_rotacion, Abonados, Plazas_reserva, Abonos, PlazasTotales As Integer
        Dim Facturado, Rotacion, Efectivo, Tarjeta, Otros, Caja, Atm, Media, Total_a_cobrar, Cobrado, Pendiente, Pendiente_caja, Pendiente_transferencia, Pendiente_cargo_en_cuenta, Frotacion_apps As Double
        Dim Completo As String = "DESCONOCIDO"
        Dim Tickets As Integer = 0
        Dim command As String = ""

        ' The inner query keeps one row per payment made today, because grouping by pa_id
        ' collapses a payment's several products. Each payment is labelled by SqlFiltroAbonos and
        ' by method: 1 cash, 2/3 card, 4/8 bank, and any other method NULL, which lands in no
        ' method column. The outer GROUP BY fecha returns no row when there were no payments.
        ' Every amount, PlazasTotales included, then stays 0.
        command = "SELECT fecha,IFNULL(sum(amount),0) as Facturado  " &
                ",IFNULL(SUM(CASE WHEN description Not in ('abono', 'Abono') then amount  else 0 END ),0) as Rotacion  " &
                ",IFNULL(SUM(CASE WHEN payment_method='Efectivo' then amount  else 0 END ),0) as Efectivo  " &
                ",IFNULL(SUM(CASE WHEN payment_method='Tarjeta' then amount  else 0 END ),0) as Tarjeta  " &
                ",IFNULL(SUM(CASE WHEN payment_method='Banco' then amount  else 0 END ),0) as Otros  " &
                ",IFNULL(SUM(CASE WHEN te_type=2 then 0 ELSE amount END),0) as 'Caja manual'  " &
                ",IFNULL(SUM(CASE WHEN te_type=2 then amount ELSE 0 END),0) as 'ATM'  " &
                ",(SELECT sum(zo_capacity) FROM 3access.zone) as PlazasTotales  " &
                "FROM " &
                " (SELECT  DATE(pa_datetime) as fecha, pa_amount as amount,te_type, " &
                " Case WHEN pa_method=1 then 'Efectivo' when pa_method in (2,3) then 'Tarjeta' when pa_method in (8,4) then 'Banco' END as payment_method, " &
                " " & SqlFiltroAbonos & " as DESCRIPTION " &
                " FROM 3access.payment inner join payment_product on pa_id=ppr_pa_id " &
                "And date(pa_datetime)=date(NOW()) inner join terminal on pa_te_id=te_id group by pa_id) as datos GROUP BY fecha;"

        Try
            If myconn.State = ConnectionState.Closed Then myconn.Open()

            ' A CommandTimeout of 0 means this query has no time limit.
            Dim sqlcommand As New MySqlCommand(command, myconn) With {
                            .CommandTimeout = 0
                        }
            sqlcommand.Parameters.AddWithValue("@idparking", imasdetres_id)

            Dim myreader As MySqlDataReader = sqlcommand.ExecuteReader

            While myreader.Read
                ' These amounts are wrapped in IFNULL in the SQL, so they are assigned without a
                ' DBNull check.
                Facturado = myreader("Facturado")
                Rotacion = myreader("Rotacion")
                Efectivo = myreader("Efectivo")
                Tarjeta = myreader("Tarjeta")
                Otros = myreader("Otros")
                ' te_type 2 counts as ATM, and every other terminal type, NULL included, counts as
                ' Caja manual. The two therefore always add up to Facturado. Example: 10 on a
                ' type-2 terminal and 5 elsewhere give ATM 10, Caja 5, Facturado 15.
                Caja = myreader("Caja manual")
                Atm = myreader("ATM")
                PlazasTotales = If(Not IsDBNull(myreader("PlazasTotales")), CInt(myreader("PlazasTotales")), 0)
            End While
            myreader.Close()

            If myconn.State = ConnectionState.Closed Then myconn.Open()
            ' Both derived tables are ungrouped aggregates returning exactly one row, so the CROSS
            ' JOIN yields one row. In coches, every presentCredential is a vehicle present now:
            ' ROTACION when pc_cr_id is NULL, ABONADOS otherwise. The subscription side takes
            ' active, undeleted, unexpired clients with type-4 accounts on a fa_type 2 fare whose
            ' fap_cost is not 0.
            command = "SELECT * FROM (SELECT count(pc_id) as TOTAL, SUM(CASE WHEN pc_cr_id is null then 1 else 0 END) as ROTACION, " &
            "SUM(CASE WHEN pc_cr_id is null then 0 else 1 END) as ABONADOS FROM 3access.presentCredential) as coches CROSS JOIN " &
            "(SELECT SUM(IFNULL(NULLIF(bays.num_plazas, 0), 1)) as ABONOS, IFNULL(SUM(fap_cost) / SUM(IFNULL(NULLIF(bays.num_plazas, 0), 1)), 0) as MEDIA, " &
            "IFNULL(SUM(fap_cost),0) as 'TOTAL A COBRAR', " &
            "IFNULL(SUM(CASE WHEN acc_paymentDueDate>NOW() THEN fap_cost else 0 END),0) as COBRADO, " &
            "IFNULL(SUM(CASE WHEN acc_paymentDueDate<NOW() THEN fap_cost else 0 END),0) as PENDIENTE, " &
            "IFNULL(SUM(CASE WHEN acc_paymentMethod !=8 and acc_paymentDueDate<NOW() then fap_cost else 0 END ),0) as 'PENDIENTE CAJA', " &
            "0 as 'PENDIENTE TRANSFERENCIA', " &
            "IFNULL(SUM(CASE WHEN acc_paymentMethod in (8) and acc_paymentDueDate<NOW() then fap_cost else 0 END ),0) as 'PENDIENTE CARGO EN CUENTA' " &
            "FROM 3access.client " &
            "INNER JOIN account on account.acc_cl_id=cl_id and cl_deleted=0 and cl_active=1 and acc_deleted=0 and acc_active=1 and acc_type=4 and (cl_expirationDate>now() or cl_expirationDate is null) " &
            "INNER JOIN fare on acc_fa_id= fare.fa_id " &
            "INNER JOIN farePeriod on fap_fa_id= fare.fa_id and fa_type=2 " &
            "LEFT JOIN (SELECT abu_acc_id, SUM(abu_number) as num_plazas FROM 3access.account_bays_unspecified GROUP BY abu_acc_id) as bays on bays.abu_acc_id = account.acc_id " &
            "WHERE fap_cost !=0) as abonados;"
            Dim sql As MySqlCommand = New MySqlCommand(command, myconn)
            myreader = sql.ExecuteReader

            While myreader.Read
                Plazas_ocupadas = If(Not IsDBNull(myreader("TOTAL")), CInt(myreader("TOTAL")), 0)
                Plazas_rotacion = If(Not IsDBNull(myreader("ROTACION")), CInt(myreader("ROTACION")), 0)
                Abonados = If(Not IsDBNull(myreader("ABONADOS")), CInt(myreader("ABONADOS")), 0)
                Plazas_reserva = 0
                ' ABONOS counts places, not accounts. Each account adds its summed abu_number, and
                ' an account with no bay rows or a sum of 0 counts as 1. Example: accounts with 3
                ' bays, 0 bays and no bay rows give 3+1+1 = 5. With fap_cost totalling 250, MEDIA
                ' is 50.
                Abonos = If(Not IsDBNull(myreader("ABONOS")), CInt(myreader("ABONOS")), 0)
                Media = myreader("MEDIA")
                Total_a_cobrar = myreader("TOTAL A COBRAR")
                ' COBRADO takes the costs whose acc_paymentDueDate is still ahead and PENDIENTE
                ' those already past. A NULL due date is in neither. PENDIENTE CAJA and PENDIENTE
                ' CARGO EN CUENTA split the past-due part by acc_paymentMethod other than 8 or
                ' equal to 8, and a NULL method is in neither. PENDIENTE TRANSFERENCIA is always 0
                ' on this branch.
                Cobrado = myreader("COBRADO")
                Pendiente = myreader("PENDIENTE")
                Pendiente_caja = myreader("PENDIENTE CAJA")
                Pendiente_transferencia = myreader("PENDIENTE TRANSFERENCIA")
                Pendiente_cargo_en_cuenta = myreader("PENDIENTE CARGO EN CUENTA")

            End While
            myreader.Close()

            ' Looks up today's app rotation by imasdtres_id. With no matching row Frotacion_apps
            ' stays 0. The source query wraps the value in COALESCE, so a matched row never holds
            ' NULL.
            Dim rows As DataRow() = dtresultados_dia.Select("id_parking = " & imasdetres_id)
            If rows.Length > 0 Then
                Frotacion_apps = rows(0)("rotacion")
            End If

            Try
                ' Counts all payments dated today. If the query fails, Tickets stays 0 and the
                ' rest of the row is still written.
                Dim query As String = "SELECT COUNT(pa_id) tickets from (SELECT payment.*, (select max(ppr_pr_desc) from 3access.payment_product where payment_product.ppr_pa_id=payment.pa_id) as ppr_pr_desc FROM 3access.payment) as datos WHERE DATE(pa_dateTime) = DATE(NOW())"
                Using cmd As New MySqlCommand(query, myconn)
                    Dim result = cmd.ExecuteScalar()
                    If result IsNot Nothing AndAlso Not DBNull.Value.Equals(result) Then
                        Tickets = Convert.ToInt32(result)
                    End If
                End Using
            Catch ex As Exception
                ' No actualiza tickets o ignora el error
            End Try

            Try
                ' Takes the newest occupation-signal log entry: a full flag of 1 gives COMPLETO,
                ' anything else LIBRE. An empty log returns no value, so Completo stays
                ' DESCONOCIDO.
                Dim query As String = "SELECT CASE WHEN osl_occupationSignalFull=1 then 'COMPLETO' ELSE 'LIBRE' END Completo FROM occupationSignalLog ORDER BY osl_datetime DESC LIMIT 1;"
                Using cmd As New MySqlCommand(query, myconn)
                    Dim result = cmd.ExecuteScalar()
                    If result IsNot Nothing AndAlso Not DBNull.Value.Equals(result) Then
                        Completo = result.ToString()
                    End If
                End Using
            Catch ex As Exception
                ' No actualiza Completo o ignora el error
            End Try

            ' The arguments are in the same order as in the SQL Server branch. Vehicles present go
            ' to total, credential-less ones to rotacion and credentialed ones to abonado_reserva.
            ' The non-subscription amount goes to frotacion.
            anadir_datos(parking, Plazas_ocupadas, Plazas_rotacion, Plazas_reserva, Abonados, Facturado, Efectivo, Tarjeta, Otros, Caja, Atm, Abonos, Media, Total_a_cobrar, Cobrado, Pendiente, Pendiente_caja, Pendiente_transferencia, Pendiente_cargo_en_cuenta, Rotacion, Frotacion_apps, PlazasTotales, Completo, Tickets)
            Buscar_datos_imasdtres = Total_a_cobrar
        Catch ex As Exception
            Console.ForegroundColor = ConsoleColor.Yellow
            Console.WriteLine("[ERROR IMASD-DIA] Parking ID: " & parking & ". Fallo en la función.")
            Console.WriteLine("Detalle: " & ex.Message)
            Console.ResetColor()
            Return 0 ' Devolvemos 0 para que no interrumpa el flujo.
        End Try
    End Function


    ''' <summary>
    ''' Replaces the single estado_admin row of a parking with a fresh one stamped with the current
    ''' time. The DELETE removes any earlier row for the id, then the INSERT writes every column.
    ''' The two statements run without a transaction, so if the INSERT fails after the DELETE, the
    ''' parking has no row until the next successful run. Errors are logged here and never reach the
    ''' caller.
    ''' </summary>
    Sub anadir_datos(idparking As Integer, total As Integer, rotacion As Integer, reserva As Integer, abonado_reserva As Integer, facturado As Double, efectivo As Double, tarjeta As Double, otros As Double, caja As Double, atm As Double, abonos As Integer, Media As Double, total_cobrar As Double, cobrado As Double, pendiente As Double, pendiente_caja As Double, pendiente_trans As Double, pendiente_banco As Double, frotacion As Double, frotacion_apps As Double, PlazasTotales As Integer, estado As String, tickets As Integer)
        Try
            Using myConn As New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("DratetorConnectionString").ConnectionString)
                Dim myCommand As SqlCommand
                myConn.Open()
                myCommand = New SqlCommand("DELETE from estado_admin where idparking=@idparking", myConn)
                myCommand.Parameters.AddWithValue("@idparking", idparking)
                myCommand.ExecuteNonQuery()
                myCommand = New SqlCommand("INSERT INTO [dbo].[estado_admin]([idparking],[ultima_actualizacion],[total],[rotacion],[reserva],[abonado_reserva],[facturado],[efectivo],[tarjeta],[otros],[caja],[atm],[abonos],[media],[total_cobrar],[cobrado],[pendiente],[pendiente_caja],[pendiente_trans],[pendiente_banco], frotacion, frotacion_apps, PlazasTotales, estado, tickets)" &
            " VALUES (@idparking,@ultima_actualizacion,@total,@rotacion,@reserva,@abonado_reserva,@facturado,@efectivo,@tarjeta,@otros,@caja,@atm,@abonos,@media,@total_cobrar,@cobrado,@pendiente,@pendiente_caja,@pendiente_trans,@pendiente_banco, @frotacion, @frotacion_apps, @PlazasTotales, @estado, @tickets)", myConn)

                ' SqlClient matches parameters by name, so the order of these AddWithValue calls
                ' does not have to follow the column list.
                myCommand.Parameters.AddWithValue("@idparking", idparking)
                ' Now is the clock of the machine running this job, not the parking server's.
                myCommand.Parameters.AddWithValue("@ultima_actualizacion", Now)
                myCommand.Parameters.AddWithValue("@total", total)
                myCommand.Parameters.AddWithValue("@rotacion", rotacion)
                myCommand.Parameters.AddWithValue("@reserva", reserva)
                myCommand.Parameters.AddWithValue("@abonado_reserva", abonado_reserva)
                myCommand.Parameters.AddWithValue("@facturado", facturado)
                myCommand.Parameters.AddWithValue("@frotacion", frotacion)
                myCommand.Parameters.AddWithValue("@frotacion_apps", frotacion_apps)
                myCommand.Parameters.AddWithValue("@efectivo", efectivo)
                myCommand.Parameters.AddWithValue("@tarjeta", tarjeta)
                myCommand.Parameters.AddWithValue("@otros", otros)
                myCommand.Parameters.AddWithValue("@caja", caja) ' Caja manual
                myCommand.Parameters.AddWithValue("@atm", atm)
                myCommand.Parameters.AddWithValue("@abonos", abonos)
                myCommand.Parameters.AddWithValue("@media", Media)
                myCommand.Parameters.AddWithValue("@total_cobrar", total_cobrar)
                myCommand.Parameters.AddWithValue("@cobrado", cobrado)
                myCommand.Parameters.AddWithValue("@pendiente", pendiente)
                myCommand.Parameters.AddWithValue("@pendiente_caja", pendiente_caja)
                myCommand.Parameters.AddWithValue("@pendiente_trans", pendiente_trans)
                myCommand.Parameters.AddWithValue("@pendiente_banco", pendiente_banco)
                myCommand.Parameters.AddWithValue("@PlazasTotales", PlazasTotales)
                myCommand.Parameters.AddWithValue("@estado", estado)
                myCommand.Parameters.AddWithValue("@tickets", tickets)
                myCommand.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            Console.ForegroundColor = ConsoleColor.Red
            Console.WriteLine("[ERROR DB Central] Fallo al insertar/actualizar datos diarios para Parking ID: " & idparking)
            Console.WriteLine("Detalle: " & ex.Message)
            Console.ResetColor()
        End Try
    End Sub

#End Region

#Region "Mes en curso"

    ''' <summary>
    ''' Month-to-date figures from the parking's SQL Server database. TOTAL is every charge this
    ''' calendar month paid with codforpag 0, 1, 2 or 6, by the remote GETDATE(). ROTACION is the
    ''' part outside groups whose description has ABONO or LAVADO. Rows whose des matches the
    ''' excluded name are left out of both. The amount to collect passed in from the daily call is
    ''' stored as abonados. Errors are logged and nothing is written.
    ''' </summary>
    Sub Buscar_datos_equinsa_mes(idparking As Integer, myConn As SqlConnection, total_cobrar_mes As Double, dtResultados As DataTable, imasdetres_id As Integer)

        Dim total, Rotacion, Rotacion_apps, TotalReserva As Double
        total = 0
        Rotacion = 0
        Rotacion_apps = 0
        TotalReserva = 0
        Try
            If myConn.State = ConnectionState.Closed Then myConn.Open()


            Dim myCommand As New SqlCommand("SELECT " &
                            "SUM(dbo.detcob.imptot) as TOTAL, " &
                             "SUM(CASE WHEN grupro.des not like '%ABONO%' and not grupro.des like '%LAVADO%'  " &
                             "then (dbo.detcob.imptot) ELSE 0 END) AS ROTACION " &
                             "FROM " &
                             " dbo.cob INNER JOIN dbo.detcob ON dbo.cob.codins = dbo.detcob.codins AND dbo.cob.cod = dbo.detcob.codcob " &
                             " INNER JOIN grupro on grupro.cod = detcob.codgrupro " &
                             " WHERE " &
                             " MONTH(dbo.cob.fechor)=MONTH(GETDATE()) and YEAR(dbo.cob.fechor)=YEAR(GETDATE()) " &
                             "  and codforpag in (0,1,2,6) and des not like '%Telpark%'", myConn) With {
                             .CommandTimeout = 300
                             }

            Dim myReader As SqlDataReader = myCommand.ExecuteReader
            While myReader.Read
                total = If(Not IsDBNull(myReader("TOTAL")), CDbl(myReader("TOTAL")), 0)
                Rotacion = If(Not IsDBNull(myReader("ROTACION")), CDbl(myReader("ROTACION")), 0)
            End While
            myReader.Close()

            Dim command As String = "Select SUM([imp]) As rotacion " & "From [saga].[dbo].[entsal] " &
            " inner join grupro on entsal.codgrupro=grupro.cod and grupro.codtipsop=16 " &
            " Where [imp] < 500 And Year(fechor) =@anio And Month(fechor) =@mes And des Not Like '%bonos%' and des not like '%reserva%'"
            myCommand = New SqlCommand(command, myConn)
            ' Year and month here come from this machine's clock, while the first query used the
            ' remote server's GETDATE().
            myCommand.Parameters.AddWithValue("@anio", Year(Now))
            myCommand.Parameters.AddWithValue("@mes", Month(Now))
            myReader = myCommand.ExecuteReader
            While myReader.Read
                Rotacion_apps = If(Not IsDBNull(myReader("rotacion")), CDbl(myReader("rotacion")), 0)
            End While
            myReader.Close()

            ' dtResultados is keyed by id_parking, which holds the imasdtres_id, not idparking.
            ' With no match TotalReserva stays 0.
            Dim rows As DataRow() = dtResultados.Select("id_parking = " & imasdetres_id)
            If rows.Length > 0 Then
                TotalReserva = rows(0)("reservas")
            End If

            ' Argument positions: facturado gets TOTAL, abonados the amount to collect, frotacion
            ' ROTACION, rotacion_apps the entsal sum, and reservas the booking amount.
            anadir_datos_mes(idparking, total, total_cobrar_mes, Rotacion, Rotacion_apps, TotalReserva)
        Catch ex As Exception
            Console.ForegroundColor = ConsoleColor.Yellow
            Console.WriteLine("[ERROR EQUINSA-MES] Parking ID: " & idparking & ". Detalle: " & ex.Message)
            Console.ResetColor()
            ' No relanzamos, para no detener el proceso principal
        End Try
    End Sub

    ''' <summary>
    ''' Month-to-date payments from the remote MySQL database, labelled the same way as in the daily
    ''' query. There is no outer GROUP BY, so the aggregate always returns one row, 0 through IFNULL
    ''' when the month has none. App rotation comes from the rotacion column of dtResultados.
    ''' Reservations are written as 0, and the amount to collect from the daily call goes into
    ''' abonados.
    ''' </summary>
    Public Sub Buscar_datos_imasdtres_mes(parking As String, myconn As MySqlConnection, imasdetres_id As Integer, total_cobrar_mes As Double, dtResultados As DataTable)
        Dim command As String = ""
        Dim Total, Rotacion, Rotacion_apps, Reserva As Double
        Total = 0
        Rotacion = 0
        Rotacion_apps = 0
        Reserva = 0
        Try
            If myconn.State = ConnectionState.Closed Then myconn.Open()
            command = "SELECT IFNULL(sum(amount),0) as Total " &
                   ",IFNULL(SUM(CASE WHEN description Not in ('abono', 'Abono') then amount  else 0 END ),0) as Rotacion" &
                   " FROM (" &
                   "SELECT  DATE(pa_datetime) as fecha, pa_amount as amount,te_type," &
                   "Case WHEN pa_method=1 then 'Efectivo' when pa_method in (2,3) then 'Tarjeta' when pa_method in (8,4) then 'Banco' END as payment_method," &
                   " " & SqlFiltroAbonos & " as description" &
                   " FROM 3access.payment inner join payment_product on pa_id=ppr_pa_id" &
                   " And month(pa_datetime)=month(NOW())" &
                   " And year(pa_datetime)=year(NOW())" &
                   " inner join terminal on pa_te_id=te_id" &
                   " group by pa_id) as datos;"

            Dim sqlcommand As New MySqlCommand(command, myconn) With {
                .CommandTimeout = 0
            }
            sqlcommand.Parameters.AddWithValue("@idparking", imasdetres_id)

            Dim myreader As MySqlDataReader = sqlcommand.ExecuteReader

            While myreader.Read
                Total = If(Not IsDBNull(myreader("Total")), CDbl(myreader("Total")), 0)
                Rotacion = If(Not IsDBNull(myreader("Rotacion")), CDbl(myreader("Rotacion")), 0)
            End While
            myreader.Close()

            ' With no matching row Rotacion_apps stays 0. Otherwise it is the month's sum of plate
            ' exits without a booking priced under 500, from the booking source.
            Dim rows As DataRow() = dtResultados.Select("id_parking = " & imasdetres_id)
            If rows.Length > 0 Then
                Rotacion_apps = rows(0)("rotacion")
            End If

            anadir_datos_mes(parking, Total, total_cobrar_mes, Rotacion, Rotacion_apps, Reserva)

        Catch ex As Exception
            Console.ForegroundColor = ConsoleColor.Yellow
            Console.WriteLine("[ERROR IMASD-MES] Parking ID: " & parking & ". Detalle: " & ex.Message)
            Console.ResetColor()
            ' No relanzamos, para no detener el proceso principal
        End Try
    End Sub


    ''' <summary>
    ''' Month-to-date figures for centrally handled parkings, from vista_total rows of the current
    ''' month with pendiente=0. rotacion covers the concepts Ticket and APARCAMIENTO, and total adds
    ''' ABONADO. Example: Ticket 100, APARCAMIENTO 20 and ABONADO 50 give rotacion 120 and total
    ''' 170. Reservations come from dtResultados, and abonados and rotacion_apps are written as 0.
    ''' There is no catch here, so a failure reaches the task's catch in buscar_parkings.
    ''' </summary>
    Sub Buscar_datos_gb_mes(parking As Integer, dtResultados As DataTable, imasdetres_id As Integer)
        Dim Total_Facturado, Total_reserva, Total_rotacion, Total_abonados As Double
        Total_Facturado = 0
        Total_reserva = 0
        Total_rotacion = 0
        Total_abonados = 0

        'BUSCAMOS LOS DATOS PARA EL PARKING EN GB
        Using myConnection As New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("DratetorConnectionString").ConnectionString)
            myConnection.Open()
            Dim command As String = "SELECT " &
            "SUM(CASE WHEN concepto='Ticket' or concepto='APARCAMIENTO' then importe ELSE 0 END) as rotacion," &
            "SUM(CASE WHEN concepto='ABONADO' then importe ELSE 0 END) as abonados," &
            "SUM(CASE WHEN concepto='Ticket' or concepto='APARCAMIENTO' or concepto='ABONADO' then importe ELSE 0 END) as total " &
            "FROM [Dratetor].[dbo].[vista_total] " &
            "where idparking=@idparking and month(fecha)=month(GETDATE()) and year(fecha)=year(GETDATE()) and pendiente=0"
            Dim myCommand As SqlCommand = New SqlCommand(command, myConnection)
            myCommand.Parameters.AddWithValue("@idparking", parking)
            Dim myReader As SqlDataReader = myCommand.ExecuteReader
            While myReader.Read
                If Not IsDBNull(myReader("total")) Then
                    Total_Facturado = myReader("total")
                End If
                If Not IsDBNull(myReader("rotacion")) Then
                    Total_rotacion = myReader("rotacion")
                End If

            End While
            myReader.Close()
        End Using
        Dim rows As DataRow() = dtResultados.Select("id_parking = " & imasdetres_id)
        If rows.Length > 0 Then
            Total_reserva = rows(0)("reservas")
        End If

        anadir_datos_mes(parking, Total_Facturado, 0, Total_rotacion, 0, Total_reserva)
    End Sub

    ''' <summary>
    ''' Upserts one estado_admin_mes row per parking and calendar month. The MERGE key is
    ''' (idparking, mes, anio), with mes and anio taken from this machine's clock at write time.
    ''' Repeated runs in the same month therefore update the row instead of adding another. On
    ''' update every value column is overwritten. Errors are logged and not passed on.
    ''' </summary>
    Sub anadir_datos_mes(idparking As Integer, facturado As Double, abonados As Double, frotacion As Double, rotacion_apps As Double, reservas As Double)
        Try
            Using myConn As New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("DratetorConnectionString").ConnectionString)
                myConn.Open()
                ' Se usa MERGE para insertar o actualizar.
                Dim mergeCommand As New SqlCommand("MERGE INTO [dbo].[estado_admin_mes] AS Target " &
            "USING (VALUES (@idparking, @ultima_actualizacion, @facturado, @abonados, @frotacion, @rotacion_apps, @reservas, @mes, @anio)) " &
            "AS Source ([idparking],[ultima_actualizacion],[facturado],abonados,frotacion, rotacion_apps, reservas, mes, anio) " &
            "ON (Target.idparking = Source.idparking AND Target.mes = Source.mes AND Target.anio = Source.anio) " &
            "WHEN MATCHED THEN " & ' Si el parking ya existe, actualiza sus datos.
            "UPDATE SET Target.ultima_actualizacion = Source.ultima_actualizacion, Target.facturado = Source.facturado, Target.abonados = Source.abonados, Target.frotacion = Source.frotacion, Target.rotacion_apps = Source.rotacion_apps, Target.reservas = Source.reservas " &
            "WHEN NOT MATCHED BY TARGET THEN " & ' Si el parking no existe, inserta una nueva fila.
            "INSERT ([idparking],[ultima_actualizacion],[facturado],abonados,frotacion, rotacion_apps, reservas, mes, anio) VALUES (Source.idparking, Source.ultima_actualizacion, Source.facturado, Source.abonados, Source.frotacion, Source.rotacion_apps, Source.reservas, Source.mes, Source.anio);", myConn)

                mergeCommand.Parameters.AddWithValue("@idparking", idparking)
                mergeCommand.Parameters.AddWithValue("@ultima_actualizacion", Now)
                mergeCommand.Parameters.AddWithValue("@facturado", facturado)
                mergeCommand.Parameters.AddWithValue("@frotacion", frotacion)
                mergeCommand.Parameters.AddWithValue("@abonados", abonados)
                mergeCommand.Parameters.AddWithValue("@rotacion_apps", rotacion_apps)
                mergeCommand.Parameters.AddWithValue("@reservas", reservas)
                mergeCommand.Parameters.AddWithValue("@mes", Month(Now)) ' Se añade el mes actual
                mergeCommand.Parameters.AddWithValue("@anio", Year(Now))   ' Se añade el año actual

                mergeCommand.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            Console.ForegroundColor = ConsoleColor.Red
            Console.WriteLine("[ERROR DB Central] Fallo al insertar/actualizar datos mensuales para Parking ID: " & idparking)
            Console.WriteLine("Detalle: " & ex.Message)
            Console.ResetColor()
        End Try
    End Sub

    ''' <summary>
    ''' Loads per-parking month totals from the booking MySQL source. Every parkings row appears,
    ''' because of the left joins, and missing totals become 0 through COALESCE. rotacion sums plate
    ''' exits with no booking and a price under 500 whose end falls in the month. reservas sums
    ''' completed bookings (state 2) after each operator's percentage is deducted. reservas_correos
    ''' then adds amounts recorded in the central database.
    ''' </summary>
    Function ObtenerDatosReservasYRotaciones(anio As Integer, mes As Integer) As DataTable
        Dim tabla As New DataTable()
        ' In the rotation subquery each access operation is grouped into one row first, so an
        ' operation with several credentials counts its price once. In the booking subquery the
        ' date is the start time for one operator and the end time for all others, converted from
        ' UTC to Europe/Madrid. CONVERT_TZ returns NULL when the server has no time-zone tables,
        ' and such bookings then match no month.
        Dim query As String = "select id as id_parking, COALESCE(rotacion, 0) AS rotacion, COALESCE(reservas, 0) AS reservas from parkings as p left join " &
                         " (SELECT sum(price) as rotacion, id_parking FROM (SELECT GROUP_CONCAT(ac.number) As credentials, a.id_parking, ao.start_datetime, ao.end_datetime, " &
                         " case when aef.value='local_app' then 'VelmeRen' else case when  aef.value='easypark' then 'EasyPark'else case when aef.value='elparking' then 'ElParking' ELSE aef.value END end end " &
                         " AS external_integration, p.id AS parking_id, p.name AS parking_name, price   " &
                         " FROM access_operations ao JOIN access a ON a.id_access_operation = ao.id JOIN access_credentials ac ON ac.id_access = a.id JOIN access_extra_fields aef ON aef.id_access = a.id AND aef.field_name = 'externally_validated_by' JOIN parkings p ON a.id_parking = p.id WHERE type='plate' and id_access_direction=2 and id_booking is null and price is not null" &
                         " GROUP BY ao.id ORDER BY ao.start_datetime DESC) datos" &
                         " where year(end_datetime)=@anio and month(end_datetime)=@mes and price is not null " &
                         " and price<500 " &
                         " group by id_parking order by id_parking) as rot on p.id=rot.id_parking" &
                         " left join (SELECT id_parking," &
                         " SUM(CASE WHEN empresa='ElParking' then importe * (1 - (@elparking / 100.0))" &
                         " WHEN empresa='Parkapp' then importe * (1 - (@parkapp / 100.0))" &
                         " WHEN empresa='Parkimeter' then importe * (1 - (@parkimeter / 100.0))" &
                         " WHEN empresa='Parclick' then importe * (1 - (@parclick / 100.0))" &
                         " WHEN empresa='VelmeRen' then importe * (1 - (@velmeren / 100.0))" &
                         " WHEN empresa='TelPark' then importe * (1 - (@telpark / 100.0))" &
                         " WHEN empresa='We Smart Park' or empresa='WeSmartPark' then importe * (1 - (@wesmartpark / 100.0))" &
                         " END) as reservas " &
                         " FROM (SELECT parkings.name, id_parking, " &
                         " Case WHEN id_operator is null then 'VelmeRen' else" &
                         " CASE WHEN operator='Elparking' then 'ElParking'" &
                         " ELSE operator END END as empresa, " &
                         " CASE WHEN operator='Parclick' then (CONVERT_TZ(start_datetime, 'UTC', 'Europe/Madrid'))" &
                         " ELSE (CONVERT_TZ(end_datetime, 'UTC', 'Europe/Madrid')) END as fecha, " &
                         " final_price as importe   " &
                         " FROM parkapp.complete_bookings " &
                         " inner join parkings on id_parking=parkings.id " &
                         " where id_booking_state=2) as datos" &
                         " where year(fecha)=@anio " &
                         " and month(fecha)=@mes " &
                         " GROUP by name,id_parking) as res on p.id=res.id_parking" &
                         " order by id_parking"
        Using conn As New MySqlConnector.MySqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("velmeren").ConnectionString)
            Using cmd As New MySqlConnector.MySqlCommand(query, conn)
                cmd.Parameters.AddWithValue("@anio", anio)
                cmd.Parameters.AddWithValue("@mes", mes)
                ' Each percentage p reduces that operator's importe to importe × (1 − p/100). With
                ' 15, a booking of 100 counts as 85; with 18, as 82. An operator with no WHEN
                ' branch yields NULL, which SUM skips, so its bookings add nothing.
                cmd.Parameters.AddWithValue("@elparking", 15)
                cmd.Parameters.AddWithValue("@parkapp", 20)
                cmd.Parameters.AddWithValue("@parkimeter", 20)
                cmd.Parameters.AddWithValue("@parclick", 18)
                cmd.Parameters.AddWithValue("@velmeren", 20)
                cmd.Parameters.AddWithValue("@telpark", 15)
                cmd.Parameters.AddWithValue("@wesmartpark", 20)
                Dim adapter As New MySqlConnector.MySqlDataAdapter(cmd)
                ' Fill opens the closed connection itself and closes it again when done.
                adapter.Fill(tabla)
            End Using
        End Using
        Return reservas_correos(anio, mes, tabla)

    End Function

    ''' <summary>
    ''' Today's app rotation per parking from the same source, with the same rules as the month
    ''' rotation subquery, limited to exits ending today by the MySQL server's clock. Every parking
    ''' appears, with 0 when it has none. The table has no reservas column.
    ''' </summary>
    Function ObtenerDatosReservasYRotaciones_dia() As DataTable
        Dim tabla As New DataTable()
        Dim query As String = "select id as id_parking, COALESCE(rotacion, 0) AS rotacion from parkings as p left join " &
                         " (SELECT sum(price) as rotacion, id_parking FROM (SELECT GROUP_CONCAT(ac.number) As credentials, a.id_parking, ao.start_datetime, ao.end_datetime, " &
                         " case when aef.value='local_app' then 'VelmeRen' else case when  aef.value='easypark' then 'EasyPark'else case when aef.value='elparking' then 'ElParking' ELSE aef.value END end end " &
                         " AS external_integration, p.id AS parking_id, p.name AS parking_name, price   " &
                         " FROM access_operations ao JOIN access a ON a.id_access_operation = ao.id JOIN access_credentials ac ON ac.id_access = a.id JOIN access_extra_fields aef ON aef.id_access = a.id AND aef.field_name = 'externally_validated_by' JOIN parkings p ON a.id_parking = p.id WHERE type='plate' and id_access_direction=2 and id_booking is null and price is not null" &
                         " GROUP BY ao.id ORDER BY ao.start_datetime DESC) datos " &
                         " where date(end_datetime)=date(now()) and price is not null " &
                         " and price<500 " &
                         " group by id_parking order by id_parking) as rot on p.id=rot.id_parking"
        Using conn As New MySqlConnector.MySqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("velmeren").ConnectionString)
            Using cmd As New MySqlConnector.MySqlCommand(query, conn)
                cmd.Parameters.AddWithValue("@elparking", 15)
                cmd.Parameters.AddWithValue("@parkapp", 20)
                cmd.Parameters.AddWithValue("@parkimeter", 20)
                cmd.Parameters.AddWithValue("@parclick", 18)
                cmd.Parameters.AddWithValue("@velmeren", 20)
                cmd.Parameters.AddWithValue("@telpark", 15)
                cmd.Parameters.AddWithValue("@wesmartpark", 20)
                Dim adapter As New MySqlConnector.MySqlDataAdapter(cmd)
                adapter.Fill(tabla)
            End Using
        End Using

        Return tabla

    End Function

    ''' <summary>
    ''' Adds to each reservas value the bookings recorded in the central view for one operator: the
    ''' sum of Importe per imasdtres_id times 0.85. Bookings are dated by fecha_correo, and rows
    ''' with anulada set are left out. Example: 200 recorded for imasdtres_id 7, whose row already
    ''' holds reservas 30, gives 30 + 170 = 200. An imasdtres_id with no row in the table adds
    ''' nothing.
    ''' </summary>
    Function reservas_correos(anio As Integer, mes As Integer, dtResultados As DataTable) As DataTable
        Using myConnectionCentral As New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("DratetorConnectionString").ConnectionString)
            Dim command As String
            Dim myCommand As SqlCommand
            Dim myreader As SqlDataReader
            myConnectionCentral.Open()

            ' Grouping by empresa, parking, month and imasdtres_id can give several rows for one
            ' imasdtres_id when several parkings share it. Each such row is added on its own.
            command = "SELECT imasdtres_id,  SUM(importe) as importe FROM (SELECT [empresa],[vista_reservas_final].[nombre] as parking, " &
                " CASE WHEN [empresa]='TelPark' then fecha_correo else salida END as fecha " &
                " ,[Importe] ,imasdtres_id " &
                " FROM [Dratetor].[dbo].[vista_reservas_final] inner join parking on [vista_reservas_final].idparking=parking.idparking " &
                " where anulada is null and (empresa = 'TelPark' )) datos " &
                " where  year(fecha)=@anio and month(fecha)=@mes" &
                " Group by empresa, parking, month(fecha) , imasdtres_id"

            myCommand = New SqlCommand(command, myConnectionCentral)
            myCommand.Parameters.AddWithValue("@anio", anio)
            myCommand.Parameters.AddWithValue("@mes", mes)
            myreader = myCommand.ExecuteReader()

            While myreader.Read()
                ' A parking with no imasdtres_id has no row to add to.
                If IsDBNull(myreader("imasdtres_id")) Then Continue While
                Dim idParking As Integer = Convert.ToInt32(myreader("imasdtres_id"))
                Dim totalReserva As Decimal
                If IsDBNull(myreader("importe")) Then
                    totalReserva = 0D
                Else
                    totalReserva = Convert.ToDecimal(myreader("importe") * 0.85)
                End If

                ' Linear search of the table. Exit For stops at the first match, so a duplicated
                ' id_parking receives the amount only once.
                For Each row As DataRow In dtResultados.Rows
                    If Convert.ToInt32(row("id_parking")) = idParking Then
                        row("reservas") = CDbl(row("reservas")) + Convert.ToDouble(totalReserva)
                        Exit For
                    End If
                Next
            End While
        End Using

        Return dtResultados
    End Function

#End Region

#Region "Mensual"
    ''' <summary>
    ''' Procesa y almacena el estado histórico mensual de todos los parkings activos
    ''' desde el mes de hace diez días hasta el mes actual.
    ''' </summary>
    Sub buscar_parkings_historico_mensual()
        ' Starts at the month containing the date ten days ago, the same window the daily history
        ' uses. Run on the 3rd, that is the previous month, so two months are processed; run on
        ' the 15th, only the current month. Early in January it starts in the previous year's
        ' December, and the year comparison carries the loop over.
        Dim mesIterar As Integer = Month(Today.AddDays(-10))
        Dim anioIterar As Integer = Year(Today.AddDays(-10))
        Dim anioActual As Integer = DateTime.Now.Year
        Dim mesActual As Integer = DateTime.Now.Month

        ' Iterar mes a mes hasta el mes actual
        While anioIterar < anioActual OrElse (anioIterar = anioActual AndAlso mesIterar <= mesActual)
            ' Obtener los datos de reservas y rotación para el mes en curso de la iteración
            Console.WriteLine("Procesando histórico MENSUAL para: " & mesIterar.ToString("00") & "/" & anioIterar)
            ' Loaded once per month and only read by that month's tasks. A failure here is not
            ' caught in this module and ends the run.
            Dim dtResultados As DataTable = ObtenerDatosReservasYRotaciones(anioIterar, mesIterar)

            ' Conectar a la base de datos central para obtener la lista de parkings
            Using myConnectionCentral As New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("DratetorConnectionString").ConnectionString)
                Dim myReader As SqlDataReader
                Dim myCommand As SqlCommand
                Try
                    myConnectionCentral.Open()
                    myCommand = New SqlCommand("Select * from parking where activo=1 and nombre not like '%S.L%' order by nombre", myConnectionCentral)
                    myReader = myCommand.ExecuteReader()
                Catch ex As Exception
                    Console.ForegroundColor = ConsoleColor.Red
                    Console.WriteLine("Fallo BBDD central mensual.")
                    Console.ResetColor()
                    ' Return ends the whole monthly pass, so the later months of the range are
                    ' skipped as well.
                    Return
                End Try

                ' Iterar por cada parking y lanzar una tarea asíncrona para procesarlo
                Dim tasks As New List(Of Task)()
                While myReader.Read()
                    Dim idparking As Integer = CInt(myReader("idparking"))
                    Dim nombre As String = myReader("nombre").ToString()
                    Dim connectionstring As String = If(IsDBNull(myReader("connectionstring2")), Nothing, myReader("connectionstring2").ToString())
                    Dim equipos As String = myReader("equipos").ToString()
                    Dim imasdetres_id_str As String = If(IsDBNull(myReader("imasdtres_id")), Nothing, myReader("imasdtres_id").ToString())
                    Dim ip As String = If(IsDBNull(myReader("ip")), Nothing, myReader("ip").ToString())
                    Dim bbdd_user As String = If(IsDBNull(myReader("bbdd_user")), Nothing, myReader("bbdd_user").ToString())
                    Dim bbdd_pass As String = If(IsDBNull(myReader("bbdd_pass")), Nothing, myReader("bbdd_pass").ToString())

                    ' Convertir los datos necesarios para la tarea a tipos seguros antes de Task.Run
                    Dim local_mes As Integer = mesIterar
                    Dim local_anio As Integer = anioIterar
                    ' A NULL or empty imasdtres_id becomes 0. CInt throws on a non-numeric value;
                    ' that happens in this loop, outside any task or Try, so the exception leaves
                    ' the pass.
                    Dim imasdetres_id As Integer = If(String.IsNullOrEmpty(imasdetres_id_str), 0, CInt(imasdetres_id_str))

                    Dim tarea As Task = Task.Run(Sub()
                                                     ' Buscar_datos_gb_mes_historico has no catch of its
                                                     ' own, so its failures are logged here.
                                                     If connectionstring Is Nothing Then
                                                         Try
                                                             Buscar_datos_gb_mes_historico(idparking, dtResultados, imasdetres_id, local_mes, local_anio)
                                                         Catch ex As Exception
                                                             Console.ForegroundColor = ConsoleColor.Red
                                                             Console.WriteLine("[ERROR - Mensual Centralizado] Parking: " & nombre & " (ID: " & idparking & "). Detalle: " & ex.Message)
                                                             Console.ResetColor()
                                                         End Try
                                                     Else
                                                         Try
                                                             If equipos = "Equinsa" Then
                                                                 Dim connectionEquinsa As String = "Server= " & ip & "\SAGA;User Id=" & bbdd_user & ";Password=" & bbdd_pass & ";Encrypt=True;TrustServerCertificate=True;Initial Catalog=saga;Persist Security Info=True;Connection Timeout=300"
                                                                 Using myConn As New SqlConnection(connectionEquinsa)
                                                                     Buscar_datos_equinsa_mes_historico(idparking, myConn, dtResultados, imasdetres_id, local_mes, local_anio)
                                                                 End Using
                                                             ElseIf equipos = "ImasDtres" Then
                                                                 Dim connectionImasdtres As String = "Server=" & ip & ";User ID=" & bbdd_user & ";Password=" & bbdd_pass & ";Persist Security Info=True;Database=3access;Connect Timeout=120"
                                                                 Using myConn As New MySqlConnection(connectionImasdtres)
                                                                     Buscar_datos_imasdtres_mes_historico(CStr(idparking), myConn, imasdetres_id, dtResultados, local_mes, local_anio)
                                                                 End Using
                                                             End If
                                                         Catch ex As Exception
                                                             Console.ForegroundColor = ConsoleColor.Red
                                                             Console.WriteLine("[ERROR FATAL - " & equipos & " Mensual] Parking: " & nombre & " (ID: " & idparking & "). Detalle: " & ex.Message)
                                                             Console.ResetColor()
                                                         End Try
                                                     End If
                                                 End Sub)
                    tasks.Add(tarea)
                End While

                ' Months are handled one at a time. The reader is closed and all of a month's
                ' tasks finish before the next month's table is loaded.
                myReader.Close()
                ' Esperar a que todas las tareas del mes actual se completen
                Task.WaitAll(tasks.ToArray())
            End Using

            ' Avanzar al siguiente mes
            mesIterar += 1
            ' December rolls over to January of the next year. The While condition compares years
            ' before months.
            If mesIterar > 12 Then
                mesIterar = 1
                anioIterar += 1
            End If
        End While
    End Sub

    ''' <summary>
    ''' For a given mes and anio, computes the same TOTAL, ROTACION and app-rotation figures as
    ''' Buscar_datos_equinsa_mes. The amount to collect is computed here rather than passed in: it
    ''' sums imppencob over subscription periods covering the 15th of that month. Reservations come
    ''' from dtResultados. Values go to anadir_datos_mes_historico; errors are logged and nothing is
    ''' written for that parking and month.
    ''' </summary>
    Sub Buscar_datos_equinsa_mes_historico(idparking As Integer, myConn As SqlConnection, dtResultados As DataTable, imasdetres_id As Integer, mes As Integer, anio As Integer)
        Dim total, rotacion, rotacion_apps, reservas, total_a_cobrar As Double
        total = 0
        rotacion = 0
        rotacion_apps = 0
        reservas = 0
        total_a_cobrar = 0

        Try
            If myConn.State = ConnectionState.Closed Then myConn.Open()

            ' Same TOTAL and ROTACION rules as the current-month query, with the month and year as
            ' parameters instead of GETDATE().
            Dim myCommand As New SqlCommand("SELECT " &
                       "SUM(dbo.detcob.imptot) as TOTAL, " &
                       "SUM(CASE WHEN grupro.des not like '%ABONO%' and not grupro.des like '%LAVADO%' " &
                       "then (dbo.detcob.imptot) ELSE 0 END) AS ROTACION " &
                       "FROM " &
                       "dbo.cob INNER JOIN dbo.detcob ON dbo.cob.codins = dbo.detcob.codins AND dbo.cob.cod = dbo.detcob.codcob " &
                       "INNER JOIN grupro on grupro.cod = detcob.codgrupro " &
                       "WHERE " &
                       "MONTH(dbo.cob.fechor)=@mes and YEAR(dbo.cob.fechor)=@anio " &
                       "and codforpag in (0,1,2,6) and des not like '%Telpark%'", myConn) With {
                       .CommandTimeout = 300
                    }
            myCommand.Parameters.AddWithValue("@mes", mes)
            myCommand.Parameters.AddWithValue("@anio", anio)

            Dim myReader As SqlDataReader = myCommand.ExecuteReader
            While myReader.Read
                total = If(Not IsDBNull(myReader("TOTAL")), CDbl(myReader("TOTAL")), 0)
                rotacion = If(Not IsDBNull(myReader("ROTACION")), CDbl(myReader("ROTACION")), 0)
            End While
            myReader.Close()

            ' Rotación de apps con la condición de imp < 500.
            Dim command As String = "Select SUM([imp]) As rotacion " &
                                    "From [saga].[dbo].[entsal] " &
                                    "inner join grupro on entsal.codgrupro=grupro.cod and grupro.codtipsop=16 " &
                                    "Where [imp] < 500 And Year(fechor)=@anio And Month(fechor)=@mes And des Not Like '%bonos%' and des not like '%reserva%'"
            myCommand = New SqlCommand(command, myConn)
            myCommand.Parameters.AddWithValue("@anio", anio)
            myCommand.Parameters.AddWithValue("@mes", mes)
            myReader = myCommand.ExecuteReader
            While myReader.Read
                rotacion_apps = If(Not IsDBNull(myReader("rotacion")), CDbl(myReader("rotacion")), 0)
            End While
            myReader.Close()

            ' Consulta para total_a_cobrar
            Dim cmdCobrar As New SqlCommand("SELECT " &
                            "SUM(dbo.renpro.imppencob) AS [TOTAL A COBRAR] " &
                            "FROM dbo.renpro " &
                            "INNER JOIN " &
                            "dbo.proencir ON dbo.renpro.idepro = dbo.proencir.idepro INNER JOIN " &
                            "dbo.cli ON dbo.proencir.codcli = dbo.cli.cod " &
                            "WHERE imppencob>1 and " &
                            "(CAST(CONVERT(varchar(4), @anio) + '-' + RIGHT('0' + CONVERT(varchar(2), @mes), 2) + '-15' AS DATE) " &
                            "BETWEEN dbo.renpro.initra AND dbo.renpro.fintra)", myConn)
            ' The reference date is built as the text 'anio-mm-15' with a zero-padded month; mes 3
            ' gives '-03-15'. A period counts when that date lies between initra and fintra,
            ' bounds included. Only imppencob above 1 is summed.
            cmdCobrar.Parameters.AddWithValue("@anio", anio)
            cmdCobrar.Parameters.AddWithValue("@mes", mes)
            Dim readerCobrar = cmdCobrar.ExecuteReader()

            ' An ungrouped aggregate always returns one row. With no periods its sum is NULL and
            ' total_a_cobrar stays 0.
            If readerCobrar.Read() Then
                total_a_cobrar = If(Not IsDBNull(readerCobrar("TOTAL A COBRAR")), CDbl(readerCobrar("TOTAL A COBRAR")), 0)
            End If
            readerCobrar.Close()

            ' Lógica para buscar la reserva
            Dim rows As DataRow() = dtResultados.Select("id_parking = " & imasdetres_id)
            If rows.Length > 0 Then
                ' Reservations come from the month's dtResultados row matched by imasdtres_id. App
                ' rotation on this branch came from entsal above.
                reservas = rows(0)("reservas")
            End If

            ' Llamada para guardar los datos, añadiendo total_a_cobrar
            anadir_datos_mes_historico(idparking, total, total_a_cobrar, rotacion, rotacion_apps, reservas, mes, anio)

        Catch ex As Exception
            ' Manejo del error
            Console.ForegroundColor = ConsoleColor.Yellow
            Console.WriteLine("[ERROR EQUINSA-MES HIST] Parking ID: " & idparking & ". Detalle: " & ex.Message)
            Console.ResetColor()
        End Try
    End Sub

    ''' <summary>
    ''' MySQL counterpart for a given month. It totals that month's payments with the same labelling
    ''' as the daily query. The amount to collect is the fap_cost of type-4 accounts on fa_type 2
    ''' fares whose client has not expired by the 15th of the month. App rotation and reservations
    ''' both come from dtResultados. Errors are logged and nothing is written for that parking and
    ''' month.
    ''' </summary>
    Sub Buscar_datos_imasdtres_mes_historico(parking As String, myconn As MySqlConnection, imasdetres_id As Integer, dtResultados As DataTable, mes As Integer, anio As Integer)
        Dim command As String = ""
        Dim total, rotacion, rotacion_apps, reservas, total_a_cobrar As Double
        total = 0
        rotacion = 0
        rotacion_apps = 0
        reservas = 0
        total_a_cobrar = 0

        Try
            If myconn.State = ConnectionState.Closed Then myconn.Open()

            ' There is no outer GROUP BY, so this returns one row, 0 through IFNULL, even for a
            ' month without payments.
            command = "SELECT IFNULL(sum(amount),0) as Total " &
                  ",IFNULL(SUM(CASE WHEN description Not in ('abono', 'Abono') then amount else 0 END ),0) as Rotacion" &
                  " FROM (" &
                  "SELECT DATE(pa_datetime) as fecha, pa_amount as amount,te_type," &
                  "Case WHEN pa_method=1 then 'Efectivo' when pa_method in (2,3) then 'Tarjeta' when pa_method in (8,4) then 'Banco' END as payment_method," &
                  " " & SqlFiltroAbonos & " as description" &
                  " FROM 3access.payment inner join payment_product on pa_id=ppr_pa_id" &
                  " And month(pa_datetime)=@mes" &
                  " And year(pa_datetime)=@anio" &
                  " inner join terminal on pa_te_id=te_id" &
                  " group by pa_id) as datos;"

            Dim sqlcommand As New MySqlCommand(command, myconn) With {
            .CommandTimeout = 0
        }
            sqlcommand.Parameters.AddWithValue("@mes", mes)
            sqlcommand.Parameters.AddWithValue("@anio", anio)
            Dim myreader As MySqlDataReader = sqlcommand.ExecuteReader

            While myreader.Read
                total = If(Not IsDBNull(myreader("Total")), CDbl(myreader("Total")), 0)
                rotacion = If(Not IsDBNull(myreader("Rotacion")), CDbl(myreader("Rotacion")), 0)
            End While
            myreader.Close()

            ' Este cálculo se basa en la tabla de clientes y abonos, y no depende de pagos diarios.
            command = "SELECT ifnull(SUM(fap_cost),0) as 'TOTAL_A_COBRAR'" &
                      " FROM 3access.client" &
                      " inner join account on account.acc_cl_id=cl_id and cl_deleted=0  and acc_deleted=0" &
                      " and acc_type=4" &
                      " and (cl_expirationDate > STR_TO_DATE(CONCAT(@anio, '-', LPAD(@mes, 2, '0'), '-15'), '%Y-%m-%d') or cl_expirationDate is null)" &
                      " inner join fare on acc_fa_id= fare.fa_id" &
                      " inner join farePeriod on fap_fa_id= fare.fa_id and fa_type=2" &
                      " where fap_cost !=0;"

            ' LPAD pads the month to two digits, so mes 3 becomes '-03-15' before STR_TO_DATE
            ' parses it. A client with a NULL expiration date counts whatever the month.
            Dim sql As New MySqlCommand(command, myconn)
            sql.Parameters.AddWithValue("@anio", anio)
            sql.Parameters.AddWithValue("@mes", mes)
            Dim myreader2 As MySqlDataReader = sql.ExecuteReader

            If myreader2.Read Then
                ' IFNULL keeps the single aggregate row non-NULL, so CDbl never meets DBNull here.
                total_a_cobrar = CDbl(myreader2("TOTAL_A_COBRAR"))
            End If
            myreader2.Close()


            Dim rows As DataRow() = dtResultados.Select("id_parking = " & imasdetres_id)
            If rows.Length > 0 Then
                ' TryParse leaves 0 when the text can't be parsed, so a bad cell writes 0 instead
                ' of failing the parking.
                Double.TryParse(rows(0)("rotacion").ToString(), rotacion_apps)
                Double.TryParse(rows(0)("reservas").ToString(), reservas)
            End If
            ' Llamada para guardar los datos, añadiendo total_a_cobrar
            anadir_datos_mes_historico(parking, total, total_a_cobrar, rotacion, rotacion_apps, reservas, mes, anio)

        Catch ex As Exception
            ' Manejo del error
            Console.ForegroundColor = ConsoleColor.Yellow
            Console.WriteLine("[ERROR IMASD-MES HIST] Parking ID: " & parking & ". Detalle: " & ex.Message)
            Console.ResetColor()
        End Try
    End Sub

    ''' <summary>
    ''' For a given month, sums vista_total rows with pendiente=0 into rotacion (Ticket and
    ''' APARCAMIENTO), abonados (ABONADO) and total (all three). Here the ABONADO sum is written
    ''' into abonados. App rotation is 0, and reservations come from dtResultados. Failures
    ''' propagate to the task's catch in buscar_parkings_historico_mensual.
    ''' </summary>
    Sub Buscar_datos_gb_mes_historico(parking As Integer, dtResultados As DataTable, imasdetres_id As Integer, mes As Integer, anio As Integer)
        Dim total, total_reserva, total_rotacion, total_abonados As Double
        total = 0
        total_reserva = 0
        total_rotacion = 0
        total_abonados = 0

        Using myConnection As New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("DratetorConnectionString").ConnectionString)
            myConnection.Open()
            Dim command As String = "SELECT " &
                  "SUM(CASE WHEN concepto='Ticket' or concepto='APARCAMIENTO' then importe ELSE 0 END) as rotacion," &
                  "SUM(CASE WHEN concepto='ABONADO' then importe ELSE 0 END) as abonados," &
                  "SUM(CASE WHEN concepto='Ticket' or concepto='APARCAMIENTO' or concepto='ABONADO' then importe ELSE 0 END) as total " &
                  "FROM [Dratetor].[dbo].[vista_total] " &
                  "where idparking=@idparking and month(fecha)=@mes and year(fecha)=@anio and pendiente=0"
            Dim myCommand As SqlCommand = New SqlCommand(command, myConnection)
            myCommand.Parameters.AddWithValue("@idparking", parking)
            myCommand.Parameters.AddWithValue("@mes", mes)
            myCommand.Parameters.AddWithValue("@anio", anio)
            Dim myReader As SqlDataReader = myCommand.ExecuteReader
            While myReader.Read
                If Not IsDBNull(myReader("total")) Then total = myReader("total")
                If Not IsDBNull(myReader("rotacion")) Then total_rotacion = myReader("rotacion")
                If Not IsDBNull(myReader("abonados")) Then total_abonados = myReader("abonados")
            End While
            myReader.Close()
        End Using

        Dim rows As DataRow() = dtResultados.Select("id_parking = " & imasdetres_id)
        If rows.Length > 0 Then total_reserva = rows(0)("reservas")

        anadir_datos_mes_historico(parking, total, total_abonados, total_rotacion, 0, total_reserva, mes, anio)
    End Sub

    ''' <summary>
    ''' This writes to the same table and key (idparking, mes, anio) as anadir_datos_mes. Main runs
    ''' this monthly pass last, and its loop always reaches the current month, so the current-month
    ''' row written earlier by buscar_parkings is overwritten here. For the SQL Server equipment
    ''' branch, the abonados column then holds the subscription total for periods covering the 15th,
    ''' not the total for periods covering today.
    ''' </summary>
    Sub anadir_datos_mes_historico(idparking As Integer, facturado As Double, abonados As Double, frotacion As Double, rotacion_apps As Double, reservas As Double, mes As Integer, anio As Integer)
        ' The MERGE key (idparking, mes, anio) comes from the arguments, so any past month can be
        ' rewritten. Each call replaces all value columns of its row and stamps the current time.
        Try
            Using myConn As New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("DratetorConnectionString").ConnectionString)
                myConn.Open()

                ' MERGE para actualizar o insertar el registro.
                ' El UPSERT asegura que no se dupliquen datos. Si el registro ya existe, lo actualiza.
                Dim sqlMerge As String = "MERGE INTO [dbo].[estado_admin_mes] AS Target " &
                                           "USING (VALUES (@idparking, @ultima_actualizacion, @facturado, @abonados, @frotacion, @rotacion_apps, @reservas, @mes, @anio)) " &
                                           "AS Source ([idparking],[ultima_actualizacion],[facturado],abonados,frotacion, rotacion_apps, reservas, mes, anio) " &
                                           "ON (Target.idparking = Source.idparking AND Target.mes = Source.mes AND Target.anio = Source.anio) " &
                                           "WHEN MATCHED THEN " &
                                           "UPDATE SET Target.ultima_actualizacion = Source.ultima_actualizacion, Target.facturado = Source.facturado, Target.abonados = Source.abonados, Target.frotacion = Source.frotacion, Target.rotacion_apps = Source.rotacion_apps, Target.reservas = Source.reservas " &
                                           "WHEN NOT MATCHED BY TARGET THEN " &
                                           "INSERT ([idparking],[ultima_actualizacion],[facturado],abonados,frotacion, rotacion_apps, reservas, mes, anio) VALUES (Source.idparking, Source.ultima_actualizacion, Source.facturado, Source.abonados, Source.frotacion, Source.rotacion_apps, Source.reservas, Source.mes, Source.anio);"

                Dim mergeCommand As New SqlCommand(sqlMerge, myConn)
                mergeCommand.Parameters.AddWithValue("@idparking", idparking)
                mergeCommand.Parameters.AddWithValue("@ultima_actualizacion", Now())
                mergeCommand.Parameters.AddWithValue("@facturado", facturado)
                mergeCommand.Parameters.AddWithValue("@frotacion", frotacion)
                mergeCommand.Parameters.AddWithValue("@abonados", abonados)
                mergeCommand.Parameters.AddWithValue("@rotacion_apps", rotacion_apps)
                mergeCommand.Parameters.AddWithValue("@reservas", reservas)
                mergeCommand.Parameters.AddWithValue("@mes", mes)
                mergeCommand.Parameters.AddWithValue("@anio", anio)

                mergeCommand.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            Console.ForegroundColor = ConsoleColor.Red
            Console.WriteLine("[ERROR DB Central] Fallo al insertar histórico mensual para Parking ID: " & idparking)
            Console.WriteLine("Detalle: " & ex.Message)
            Console.ResetColor()
        End Try
    End Sub

#End Region

#Region "Histórico diario"
    ''' <summary>
    ''' Procesa y almacena el estado histórico día a día de todos los parkings activos
    ''' desde hace diez días hasta el día de ayer.
    ''' </summary>
    Sub buscar_parkings_historico()
        Dim fechaDesde As Date = Date.Today.AddDays(-10)
        ' The range runs from ten days ago to yesterday, which is ten days. Run on the 15th, it
        ' covers the 5th to the 14th; today is handled by buscar_parkings instead.
        Dim fechaHasta As Date = Date.Today.AddDays(-1)

        Console.WriteLine("Iniciando la búsqueda de datos de parkings (Histórico) desde " & fechaDesde.ToShortDateString() & " hasta " & fechaHasta.ToShortDateString() & "...")

        ' Iterar día a día
        Dim fechaIterada As Date = fechaDesde
        ' Dates run in sequence. All parkings for one date are read in parallel and merged before
        ' the next date starts. A date whose parking list can't be read gives an empty table, so
        ' nothing is merged for it and the loop moves on.
        While fechaIterada <= fechaHasta
            Console.WriteLine("Procesando fecha: " & fechaIterada.ToShortDateString())

            ' Obtener todos los datos de todos los parkings para la fecha iterada
            Dim dtData As DataTable = ObtenerDatosHistoricosPorDia(fechaIterada)

            ' "Bulk insert" o actualización masiva de esos datos en la DB_central
            InsertarOActualizarHistorico(dtData)

            fechaIterada = fechaIterada.AddDays(1)
        End While

        Console.WriteLine("Proceso de búsqueda de parkings histórico finalizado.")
    End Sub

    ''' <summary>
    ''' Recopila el estado de caja para una fecha específica de todos los parkings activos.
    ''' </summary>
    Public Function ObtenerDatosHistoricosPorDia(ByVal fecha As Date) As DataTable
        ' Columns are added only after the parking list has been read. On that failure the caller
        ' gets a table with no columns and no rows, and the merge loop does nothing.
        Dim dtData As New DataTable()
        Dim tasks As New List(Of Task)()

        Using myConnectionCentral As New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("DratetorConnectionString").ConnectionString)
            Dim myReader As SqlDataReader
            Dim myCommand As SqlCommand

            Try
                myConnectionCentral.Open()
                ' Same active-parking filter as the other passes, with the columns named.
                ' equinsa_codins is read too and handed to the SQL Server history call.
                myCommand = New SqlCommand("Select idparking, nombre, connectionstring2, equipos, imasdtres_id, ip, bbdd_user, bbdd_pass, equinsa_codins from parking where activo=1 and nombre not like '%S.L%' order by nombre", myConnectionCentral)
                myReader = myCommand.ExecuteReader()
            Catch ex As Exception
                Console.ForegroundColor = ConsoleColor.Red
                Console.WriteLine("[ERROR CRÍTICO] Fallo al abrir o leer la tabla 'parking' en la base de datos central para el proceso histórico.")
                Console.WriteLine("Detalle: " & ex.Message)
                Console.ResetColor()
                Return dtData ' Retorna un DataTable vacío
            End Try

            ' Definir la estructura del DataTable de salida
            dtData.Columns.Add("idparking", GetType(Integer))
            dtData.Columns.Add("nombre", GetType(String))
            dtData.Columns.Add("fecha", GetType(DateTime))
            dtData.Columns.Add("total", GetType(Integer))
            dtData.Columns.Add("rotacion", GetType(Integer))
            dtData.Columns.Add("reserva", GetType(Integer))
            dtData.Columns.Add("abonado_reserva", GetType(Integer))
            dtData.Columns.Add("facturado", GetType(Double))
            dtData.Columns.Add("frotacion", GetType(Double))
            dtData.Columns.Add("frotacion_apps", GetType(Double))
            dtData.Columns.Add("PlazasTotales", GetType(Integer))
            dtData.Columns.Add("tickets", GetType(Integer))

            While myReader.Read()
                Dim idparking As Integer = Convert.ToInt32(myReader("idparking"))
                Dim nombre As String = myReader("nombre").ToString()
                Dim connectionstring As String = If(IsDBNull(myReader("connectionstring2")), Nothing, myReader("connectionstring2").ToString())
                Dim equipos As String = myReader("equipos").ToString()
                Dim imasdetres_id As String = If(IsDBNull(myReader("imasdtres_id")), Nothing, myReader("imasdtres_id").ToString())
                Dim ip As String = If(IsDBNull(myReader("ip")), Nothing, myReader("ip").ToString())
                Dim bbdd_user As String = If(IsDBNull(myReader("bbdd_user")), Nothing, myReader("bbdd_user").ToString())
                Dim bbdd_pass As String = If(IsDBNull(myReader("bbdd_pass")), Nothing, myReader("bbdd_pass").ToString())
                Dim equinsa_codins As String = If(IsDBNull(myReader("equinsa_codins")), Nothing, myReader("equinsa_codins").ToString())

                ' Crear una nueva fila para este parking en el DataTable de salida
                Dim newRow As DataRow = dtData.NewRow()

                ' Asignar valores fijos de forma local para esta tarea
                newRow("idparking") = idparking
                newRow("nombre") = nombre
                newRow("fecha") = fecha

                ' Inicializar valores numéricos a 0
                newRow("total") = 0
                ' Every column starts at 0, so a task only overwrites the columns it computes.
                ' Columns it leaves alone are merged as 0.
                newRow("rotacion") = 0
                newRow("reserva") = 0
                newRow("abonado_reserva") = 0
                newRow("facturado") = 0.0
                newRow("frotacion") = 0.0
                newRow("frotacion_apps") = 0.0
                newRow("PlazasTotales") = 0
                newRow("tickets") = 0

                ' Sincronizar Add: the parking tasks lock row.Table, this same table, when they
                ' write their values.
                SyncLock dtData
                    ' The row is added with zeros before its task runs. A parking whose figures
                    ' can't be read is taken out again, so the values already stored for that date
                    ' stay; one whose equipos matches neither branch is still merged with zeros.
                    dtData.Rows.Add(newRow)
                End SyncLock

                ' Crear la tarea para cada parking y procesar los datos en la nuevaRow
                Dim tarea As Task = Task.Run(Sub()
                                                 ' The central-view function has no catch, so its
                                                 ' failures are logged here and the row is removed.
                                                 ' The remote functions catch and remove the row
                                                 ' themselves. The catch below covers what fails
                                                 ' outside them, such as constructing the connection
                                                 ' from its string.
                                                 If connectionstring Is Nothing Then
                                                     Try
                                                         Buscar_datos_gb_historico(idparking, fecha, newRow)
                                                     Catch ex As Exception
                                                         Console.ForegroundColor = ConsoleColor.Red
                                                         Console.WriteLine("[ERROR - Histórico Centralizado] Parking: " & nombre & " Fallo en Buscar_datos_gb_historico. Detalle: " & ex.Message)
                                                         Console.ResetColor()
                                                         SyncLock dtData
                                                             dtData.Rows.Remove(newRow)
                                                         End SyncLock
                                                     End Try
                                                 Else
                                                     Try
                                                         If equipos = "Equinsa" Then
                                                             Dim connectionEquinsa As String = "Server= " & ip & "\SAGA;User Id=" & bbdd_user & ";Password=" & bbdd_pass & ";Encrypt=True;TrustServerCertificate=True;Initial Catalog=saga;Persist Security Info=True;Connection Timeout=300"
                                                             Using myConn As New SqlConnection(connectionEquinsa)
                                                                 Buscar_datos_equinsa_historico(idparking, myConn, fecha, newRow, equinsa_codins)
                                                             End Using
                                                         ElseIf equipos = "ImasDtres" Then
                                                             Dim connectionImasdtres As String = "Server=" & ip & ";User ID=" & bbdd_user & ";Password=" & bbdd_pass & ";Persist Security Info=True;Database=3access;Connect Timeout=120"
                                                             Using myConn As New MySqlConnection(connectionImasdtres)
                                                                 Buscar_datos_imasdtres_historico(idparking, myConn, fecha, newRow)
                                                             End Using
                                                         End If
                                                     Catch ex As Exception
                                                         Console.ForegroundColor = ConsoleColor.Red
                                                         Console.WriteLine("[ERROR FATAL - " & equipos & "] Parking: " & nombre & " Fallo en conexión remota histórica. Detalle: " & ex.Message)
                                                         Console.ResetColor()
                                                         SyncLock dtData
                                                             dtData.Rows.Remove(newRow)
                                                         End SyncLock
                                                     End Try
                                                 End If
                                             End Sub)
                tasks.Add(tarea)
            End While

            myReader.Close()
            ' After WaitAll no task touches dtData any more, so the caller reads it without
            ' locking.
            Task.WaitAll(tasks.ToArray())
        End Using
        Return dtData
    End Function

    ''' <summary>
    ''' Day figures for centrally handled parkings, from vista_estado_caja rows whose
    ''' Ultima_actualizacion falls on the date. The car count goes to total and rotacion, and the
    ''' billed amount to facturado and frotacion. Other columns keep their zeros. Exceptions
    ''' propagate to the task, which logs them and removes the row.
    ''' </summary>
    Public Sub Buscar_datos_gb_historico(idparking As Integer, fecha As Date, row As DataRow)
        Dim total_rotacion As Integer = 0
        Dim total_facturado As Double = 0
        Dim total_reserva As Integer = 0

        Using myConnectionCentral As New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("DratetorConnectionString").ConnectionString)
            myConnectionCentral.Open()
            Dim command As String = "SELECT Parking AS Parking, SUM([Número total de coches]) AS [Número total de coches], SUM([Total facturado]) AS [Total facturado] FROM vista_estado_caja where idparking=@idparking AND CONVERT(date, Ultima_actualizacion)=@fecha GROUP BY Parking ORDER BY Parking"
            Dim myCommand As SqlCommand = New SqlCommand(command, myConnectionCentral)
            myCommand.Parameters.AddWithValue("@idparking", idparking)
            ' fecha.Date drops the time part, so the value matches CONVERT(date,
            ' Ultima_actualizacion) on the server.
            myCommand.Parameters.AddWithValue("@fecha", fecha.Date)
            Dim myReader As SqlDataReader = myCommand.ExecuteReader()
            While myReader.Read()
                If Not IsDBNull(myReader("Número total de coches")) Then
                    total_rotacion = myReader("Número total de coches")
                End If
                If Not IsDBNull(myReader("Total facturado")) Then
                    total_facturado = myReader("Total facturado")
                End If
            End While
            myReader.Close()
        End Using

        ' Bloqueamos el DataTable mientras editamos la fila
        SyncLock row.Table
            row("total") = total_rotacion
            row("rotacion") = total_rotacion
            row("facturado") = total_facturado
            row("frotacion") = total_facturado
            row("tickets") = total_reserva
        End SyncLock
    End Sub

    ''' <summary>
    ''' Fills the row for one date from the SQL Server equipment database. Errors are logged and the
    ''' row is taken out of its table, so it is not merged.
    ''' </summary>
    Public Sub Buscar_datos_equinsa_historico(idparking As Integer, myConn As SqlConnection, fecha As Date, row As DataRow, codins_saga As String)
        Dim Total As Integer = 0
        Dim Rotacion As Integer = 0
        Dim Reserva As Integer = 0
        Dim Abonado_reserva As Integer = 0
        Dim Facturado As Double = 0
        Dim Frotacion As Double = 0
        Dim Frotacion_apps As Double = 0
        Dim PlazasTotales As Integer = 0
        Dim Tickets As Integer = 0

        Try
            If myConn.State = ConnectionState.Closed Then myConn.Open()
            ' The coches subquery has no date filter: it counts the vehicles present when the job
            ' runs, so total, rotacion, reserva and abonado_reserva are only read when @fecha is
            ' today. The charges are right-joined to it, so a date with no charges still gives a row.
            Dim command As String = "SELECT " &
            "(SELECT SUM([pla]) FROM [SAGA].[dbo].[zon]) as PlazasTotales, " &
            "SUM(dbo.detcob.imptot) AS Facturado, " &
            "SUM(CASE WHEN [codtipcon] not in (9) then dbo.detcob.imptot else 0 END) AS RotacionMonto, " &
            "coches.Totales, coches.Rotacion AS CochesRotacion, coches.Reservas AS CochesReservas, coches.Abonados AS CochesAbonados " &
            "FROM " &
            "dbo.cob INNER JOIN dbo.detcob ON dbo.cob.codins = dbo.detcob.codins AND dbo.cob.cod = dbo.detcob.codcob " &
            "INNER JOIN grupro on grupro.cod = detcob.codgrupro " &
            "RIGHT JOIN (SELECT COUNT(dbo.proencir.codgrupro) AS Totales, " &
            "SUM(CASE WHEN des LIKE '%ROTACION%' or des LIKE '%EasyPark%' THEN 1 ELSE 0 END) AS Rotacion, " &
            "SUM(CASE WHEN des LIKE '%ABONO%' THEN 1 ELSE 0 END) AS Abonados, " &
            "SUM(CASE WHEN des LIKE '%Reserva web%' or des like '%ElParking (bonos)%' THEN 1 ELSE 0 END) AS Reservas FROM dbo.proencir INNER JOIN " &
            "dbo.grupro ON dbo.proencir.codgrupro = dbo.grupro.cod " &
            "WHERE (dbo.proencir.estpre = 3) AND (dbo.proencir.indestpag <> 1)) coches " &
            "ON (CONVERT(date,dbo.cob.fechor) = @fecha) " &
            "GROUP BY coches.Totales, coches.Rotacion, coches.Reservas, coches.Abonados"
            Dim sqlCmd As New SqlCommand(command, myConn) With {
                .CommandTimeout = 300
                }
            ' The date is passed without its time, matching CONVERT(date, cob.fechor).
            sqlCmd.Parameters.AddWithValue("@fecha", fecha.Date)

            Dim myreader As SqlDataReader = sqlCmd.ExecuteReader
            While myreader.Read
                Facturado = If(Not IsDBNull(myreader("Facturado")), CDbl(myreader("Facturado")), 0)
                Frotacion = If(Not IsDBNull(myreader("RotacionMonto")), CDbl(myreader("RotacionMonto")), 0)
                ' buscar_parkings_historico stops at yesterday, so in that pass this branch never
                ' runs. The four count columns are merged there as 0.
                If fecha.Date = Date.Today Then
                    Total = If(Not IsDBNull(myreader("Totales")), CInt(myreader("Totales")), 0)
                    Rotacion = If(Not IsDBNull(myreader("CochesRotacion")), CInt(myreader("CochesRotacion")), 0)
                    Abonado_reserva = If(Not IsDBNull(myreader("CochesAbonados")), CInt(myreader("CochesAbonados")), 0)
                    Reserva = If(Not IsDBNull(myreader("CochesReservas")), CInt(myreader("CochesReservas")), 0)
                End If
                PlazasTotales = If(Not IsDBNull(myreader("PlazasTotales")), CInt(myreader("PlazasTotales")), 0)
            End While
            myreader.Close()

            ' Same entsal rule as the daily query, for the given date: codtipsop 16, imp under
            ' 500, and no 'bonos' or 'reserva' in des.
            command = "Select SUM([imp]) As rotacion " &
            "From [saga].[dbo].[entsal] " &
            "inner join grupro on entsal.codgrupro=grupro.cod and grupro.codtipsop=16 " &
            "Where [imp] < 500 And convert(date,fechor) = @fecha " &
            "And des Not Like '%bonos%' and des not like '%reserva%'"
            sqlCmd = New SqlCommand(command, myConn)
            sqlCmd.Parameters.AddWithValue("@fecha", fecha.Date)
            myreader = sqlCmd.ExecuteReader
            While myreader.Read
                Frotacion_apps = If(Not IsDBNull(myreader("rotacion")), CDbl(myreader("rotacion")), 0)
            End While
            myreader.Close()

            Try
                ' A failed ticket count keeps Tickets at 0 and the row stays. The row is removed
                ' only when a query above fails.
                Dim query As String = "SELECT COUNT(cob.codins) AS tickets " &
                                      "FROM [saga].[dbo].[cob] inner join detcob on cob.cod=detcob.codcob " &
                                      "inner join [grupro] on detcob.codgrupro=[grupro].cod " &
                                      "where grupro.des not like '%ABONO%' and tipdoc='S' " &
                                      "and CONVERT(date,fechor) = @fecha"
                Using command2 As New SqlCommand(query, myConn)
                    command2.Parameters.AddWithValue("@fecha", fecha.Date)
                    Dim result = command2.ExecuteScalar()
                    If result IsNot Nothing AndAlso Not DBNull.Value.Equals(result) Then
                        Tickets = Convert.ToInt32(result)
                    End If
                End Using
            Catch ex As Exception

            End Try

            ' Bloqueamos el DataTable mientras editamos la fila para garantizar datos consistentes.
            SyncLock row.Table
                ' All values are written together under the lock once the queries have run. The
                ' row therefore either gets every value from this call or is removed by the catch
                ' below.
                row("total") = Total
                row("rotacion") = Rotacion
                row("reserva") = Reserva
                row("abonado_reserva") = Abonado_reserva
                row("facturado") = Facturado
                row("frotacion") = Frotacion
                row("frotacion_apps") = Frotacion_apps
                row("PlazasTotales") = PlazasTotales
                row("tickets") = Tickets
            End SyncLock

        Catch ex As Exception
            Console.ForegroundColor = ConsoleColor.Yellow
            Console.WriteLine("[ERROR EQUINSA-HISTORICO] Parking ID: " & idparking & ". Detalle: " & ex.Message)
            Console.ResetColor()
            ' Removal takes the same lock as the row adds in ObtenerDatosHistoricosPorDia, so
            ' concurrent changes to the row collection don't overlap.
            SyncLock row.Table
                row.Table.Rows.Remove(row)
            End SyncLock
        End Try
    End Sub
    ''' <summary>
    ''' Day figures from a remote MySQL database. Only Facturado, the non-subscription amount in
    ''' frotacion, PlazasTotales and Tickets are computed. The vehicle, reservation and app-rotation
    ''' columns are merged as 0. Errors in the payment query remove the row, as in the SQL Server
    ''' version.
    ''' </summary>
    Public Sub Buscar_datos_imasdtres_historico(parking As Integer, myconn As MySqlConnection, fecha As Date, row As DataRow)
        Dim Total As Integer = 0
        Dim Rotacion As Integer = 0
        Dim Reserva As Integer = 0
        Dim Abonado_reserva As Integer = 0
        Dim Facturado As Double = 0
        Dim Frotacion As Double = 0
        Dim Frotacion_apps As Double = 0
        Dim Tickets As Integer = 0

        Dim PlazasTotales As Integer = 0

        Try
            If myconn.State = ConnectionState.Closed Then myconn.Open()

            ' With no payments on the date, GROUP BY fecha returns no row, so PlazasTotales also
            ' stays 0 for that day.
            Dim command As String = "SELECT" &
                                    " IFNULL(sum(amount),0) as Facturado" &
                                    ", IFNULL(SUM(CASE WHEN description Not in ('abono', 'Abono') then amount else 0 END ),0) as Rotacion" &
                                    ", (SELECT sum(zo_capacity) FROM 3access.zone) as PlazasTotales" &
                                    " FROM (" &
                                    "SELECT DATE(pa_datetime) as fecha, pa_amount as amount," &
                                    " " & SqlFiltroAbonos & " as description" &
                                    " FROM 3access.payment inner join payment_product on pa_id=ppr_pa_id" &
                                    " And date(pa_datetime)=@fecha" &
                                    " group by pa_id" &
                                    ") as datos" &
                                    " GROUP BY fecha;"

            Dim sqlcommand As New MySqlCommand(command, myconn) With {
                .CommandTimeout = 0
            }
            ' The date goes in as 'yyyy-MM-dd' text, which MySQL compares with DATE(pa_datetime).
            sqlcommand.Parameters.AddWithValue("@fecha", fecha.ToString("yyyy-MM-dd"))

            Dim myreader As MySqlDataReader = sqlcommand.ExecuteReader
            While myreader.Read
                Facturado = If(Not IsDBNull(myreader("Facturado")), CDbl(myreader("Facturado")), 0)
                Frotacion = If(Not IsDBNull(myreader("Rotacion")), CDbl(myreader("Rotacion")), 0)
                PlazasTotales = If(Not IsDBNull(myreader("PlazasTotales")), CInt(myreader("PlazasTotales")), 0)
            End While
            myreader.Close()

            Try
                Dim query As String = "SELECT COUNT(pa_id) tickets from (SELECT payment.*, (select max(ppr_pr_desc) from 3access.payment_product where payment_product.ppr_pa_id=payment.pa_id) as ppr_pr_desc FROM 3access.payment) as datos WHERE DATE(pa_dateTime) = @fecha"
                Using command2 As New MySqlCommand(query, myconn)
                    command2.Parameters.AddWithValue("@fecha", fecha.ToString("yyyy-MM-dd"))
                    Dim result = command2.ExecuteScalar()
                    If result IsNot Nothing AndAlso Not DBNull.Value.Equals(result) Then
                        Tickets = Convert.ToInt32(result)
                    End If
                End Using
            Catch ex As Exception

            End Try

            ' Bloqueamos el DataTable mientras editamos la fila.
            SyncLock row.Table
                row("total") = Total
                row("rotacion") = Rotacion
                row("reserva") = Reserva
                row("abonado_reserva") = Abonado_reserva
                row("facturado") = Facturado
                row("frotacion") = Frotacion
                row("frotacion_apps") = Frotacion_apps
                row("PlazasTotales") = PlazasTotales
                row("tickets") = Tickets
            End SyncLock

        Catch ex As Exception
            Console.ForegroundColor = ConsoleColor.Yellow
            Console.WriteLine("[ERROR IMASD-HISTORICO] Parking ID: " & parking & ". Detalle: " & ex.Message)
            Console.ResetColor()
            SyncLock row.Table
                row.Table.Rows.Remove(row)
            End SyncLock
        End Try
    End Sub

    ''' <summary>
    ''' Upserts each remaining row into estado_admin_historico, keyed by (idparking, fecha), with
    ''' one MERGE per row over a single connection. A failing MERGE is logged and the next row goes
    ''' on. The Open call is not caught, so its failure leaves the historical pass.
    ''' </summary>
    Public Sub InsertarOActualizarHistorico(ByVal dtData As DataTable)
        Using myConnectionCentral As New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("DratetorConnectionString").ConnectionString)
            myConnectionCentral.Open()

            For Each row As DataRow In dtData.Rows
                Dim idparking As Integer = Convert.ToInt32(row("idparking"))
                Dim fecha As Date = Convert.ToDateTime(row("fecha"))
                Dim total As Integer = Convert.ToInt32(row("total"))
                Dim rotacion As Integer = Convert.ToInt32(row("rotacion"))
                Dim reserva As Integer = Convert.ToInt32(row("reserva"))
                Dim abonado_reserva As Integer = Convert.ToInt32(row("abonado_reserva"))
                Dim facturado As Double = Convert.ToDouble(row("facturado"))
                Dim frotacion As Double = Convert.ToDouble(row("frotacion"))
                Dim frotacion_apps As Double = Convert.ToDouble(row("frotacion_apps"))
                Dim PlazasTotales As Integer = Convert.ToInt32(row("PlazasTotales"))
                Dim tickets As Integer = Convert.ToInt32(row("tickets"))

                ' Usamos MERGE para ensamblar (o actualizar) el registro
                Dim mergeSql As String =
                "MERGE [dbo].[estado_admin_historico] AS Target " &
                "USING (VALUES (@idparking, @fecha, @total, @rotacion, @reserva, @abonado_reserva, @facturado, @frotacion, @frotacion_apps, @PlazasTotales, @ultima_actualizacion, @tickets)) " &
                "AS Source (idparking, fecha, total, rotacion, reserva, abonado_reserva, facturado, frotacion, frotacion_apps, PlazasTotales, ultima_actualizacion, tickets) " &
                "ON Target.idparking = Source.idparking AND Target.fecha = Source.fecha " &
                "WHEN MATCHED THEN " &
                "    UPDATE SET " &
                "Target.total = Source.total, " &
                "Target.rotacion = Source.rotacion, " &
                "Target.reserva = Source.reserva, " &
                "Target.abonado_reserva = Source.abonado_reserva, " &
                "Target.facturado = Source.facturado, " &
                "Target.frotacion = Source.frotacion, " &
                "Target.frotacion_apps = Source.frotacion_apps, " &
                "Target.PlazasTotales = Source.PlazasTotales, " &
                "Target.ultima_actualizacion = Source.ultima_actualizacion, " &
                "Target.tickets = Source.tickets " &
                "WHEN NOT MATCHED BY TARGET THEN " &
                "    INSERT (idparking, fecha, total, rotacion, reserva, abonado_reserva, facturado, frotacion, frotacion_apps, PlazasTotales, ultima_actualizacion, tickets) " &
                "VALUES (Source.idparking, Source.fecha, Source.total, Source.rotacion, Source.reserva, Source.abonado_reserva, Source.facturado, Source.frotacion, Source.frotacion_apps, Source.PlazasTotales, Source.ultima_actualizacion, Source.tickets);"

                Using myCommand As New SqlCommand(mergeSql, myConnectionCentral)
                    myCommand.Parameters.AddWithValue("@idparking", idparking)
                    ' Only the date part is stored, so re-running a day updates the same key
                    ' instead of adding a row.
                    myCommand.Parameters.AddWithValue("@fecha", fecha.Date)
                    myCommand.Parameters.AddWithValue("@ultima_actualizacion", Now)
                    myCommand.Parameters.AddWithValue("@total", total)
                    myCommand.Parameters.AddWithValue("@rotacion", rotacion)
                    myCommand.Parameters.AddWithValue("@reserva", reserva)
                    myCommand.Parameters.AddWithValue("@abonado_reserva", abonado_reserva)
                    myCommand.Parameters.AddWithValue("@facturado", facturado)
                    myCommand.Parameters.AddWithValue("@frotacion", frotacion)
                    myCommand.Parameters.AddWithValue("@frotacion_apps", frotacion_apps)
                    myCommand.Parameters.AddWithValue("@PlazasTotales", PlazasTotales)
                    myCommand.Parameters.AddWithValue("@tickets", tickets)

                    Try
                        myCommand.ExecuteNonQuery()
                    Catch ex As Exception
                        Console.ForegroundColor = ConsoleColor.Yellow
                        Console.WriteLine("Error en MERGE Histórico para parking " & idparking & " y fecha " & fecha.ToShortDateString() & ": " & ex.Message)
                        Console.ResetColor()
                    End Try
                End Using
            Next
        End Using
    End Sub

#End Region

End Module
