' Saves trade negotiations, their stages and their substitutions through stored procedures, and
' reads a stage's stored weekly quantities and a customer's active proposals. Each save opens its
' own connection and runs one procedure inside a transaction. It returns True only when the
' procedure reports affected rows. A database error is rolled back and comes back as False rather
' than as an exception. SaveTradeNegotiation and SaveTradeNegotiationStage first check the
' uploaded weekly table against the customer's rule from GetDaysOfValidity, and they throw before
' writing when it does not fit. SaveTradeNegotiationStage also uses GetTradeNegotiation to compare
' the upload's week range with the stored stage.
Imports JalriNo.DataAccess
Imports JalriNo.BusinessEntities
Imports System.Data.SqlClient
Imports JalriNo.General.BusinessEntities
Imports JalriNo.General.DataAccess
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Edi.DataAccess
Imports JalriNo.Edi.BusinessEntities
Imports JalriNo.TradeAgreements.BusinessEntities
Imports JalriNo.Supplychain.BusinessEntities
Imports JalriNo.Supplychain.DataAccess
Imports JalriNo.Flowers.DataAccess
Imports JalriNo.Enums
Imports System.Collections.Generic
Imports BEX = JalriNo.BusinessEntities
Imports CMMNBE = JalriNo.Common.BusinessEntities
Imports PRDAC = JalriNo.Products.DataAccess
Imports JalriNo.BarCode
Imports System.Globalization

Partial Public Class DataManagerSales : Inherits DataManagerCommon

    ''' <summary>
    ''' Validation only runs when DayRule is -1, and in that case DayRule is replaced by the value
    ''' in the customer's rule row. The rule checks throw before the connection is opened, so a
    ''' rejected upload reaches the caller as an exception and nothing is written. Failures while
    ''' saving are swallowed and returned as False.
    ''' </summary>
    Public Function SaveTradeNegotiation(ByVal dt As System.Data.DataTable, ByVal TradeNegotiationId As Integer, ByVal NegotiationStageTypeId As Integer, ByVal CustomerId As Integer, ByVal UserId As Integer, ByVal ParentTradeNegotiationStageId As Integer, ByVal StarDateTime As String, ByVal EndDateTime As String, ByVal DayRule As Integer) As Boolean
        Dim vConnection As New SqlConnection(ConnectionString)
        Dim vTransaction As SqlTransaction
        Dim vCommand As New SqlCommand
        Dim vSuccess As Boolean = False
        Dim dbManagerGeneral As New JalriNo.General.DataAccess.DBManagerGeneral(ConnectionString)

        Try
            ' Any other DayRule skips every rule check and is sent to the procedure unchanged.
            If DayRule = -1 Then
                Dim dtDaysOfValidity As DataTable
                dtDaysOfValidity = GetDaysOfValidity(NegotiationStageTypeId, CustomerId)
                Dim dtRulesOrder As DataTable = dbManagerGeneral.ValidateRuleOrderTime()

                If dtDaysOfValidity.Rows.Count > 0 Then
                    ' When the customer has several rule rows, only the one covering the current
                    ' year and week is kept. A single row is used as it is.
                    If dtDaysOfValidity.Rows.Count >= 2 Then
                        Dim rowsRule As DataRow()
                        rowsRule = Nothing
                        ' The first row's CurrentYearWeek is read as a year followed by a
                        ' two-digit week, so "202405" gives Year 2024 and week 5.
                        Dim dtWeek As DataTable = GetWeekAvailableNewNegotiationMonthly()
                        Dim Year, week As Integer
                        If dtWeek.Rows.Count > 0 Then
                            Dim drWeek As DataRow
                            drWeek = dtWeek.Rows(0)
                            Dim cadena As String = drWeek("CurrentYearWeek").ToString()
                            Year = Convert.ToInt32(cadena.Substring(0, 4))
                            week = Convert.ToInt32(cadena.Substring(4, 2))
                        Else
                            Year = System.DateTime.Now.Year
                            ' Fallback when no week is available: the calendar week of today,
                            ' counting weeks from Sunday and starting week 1 on January 1.
                            week = DatePart(DateInterval.WeekOfYear, DateTime.Now, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                        End If

                        ' WeekYear holds a comma-separated list of weeks, and Like matches the
                        ' padded week anywhere in it. Week 5 builds "Year =2024 AND WeekYear Like
                        ' '%05%'", which also matches a list containing "15" only if the text "05"
                        ' appears somewhere.
                        rowsRule = dtDaysOfValidity.Select("Year =" & Year.ToString & " AND WeekYear Like " & "'%" & String.Format("{0:00}", week) & "%'")

                        If rowsRule.Length > 0 Then
                            ' A clone keeps the schema, so the rest of the method sees a table
                            ' holding just the first matching row, with the same column positions.
                            Dim dtDaysOfValidityActive = dtDaysOfValidity.Clone()
                            dtDaysOfValidityActive.Rows.Add(rowsRule(0).ItemArray)
                            dtDaysOfValidity = dtDaysOfValidityActive
                        Else
                            Throw New Exception("No se puede cargar el archivo. El cliente no se encuentra en el año/mes configurado en la regla de pedido.")
                        End If
                    End If
                    ' The day rule is read by position (column 9), so a change in the column order
                    ' of GetDaysOfValidity's result changes which value becomes @DayRule.
                    Dim _DayRule As Integer = Integer.Parse(dtDaysOfValidity.Rows(0).Item(9).ToString())
                    DayRule = _DayRule
                    Dim listaWeek As New List(Of String)
                    Dim listaWeekOrder As New List(Of String)
                    Dim weekStoneInitialSummerCampaign As Integer
                    ' Each rule row must belong to the current calendar year. Its week list is
                    ' then checked against every week returned by ValidateRuleOrderTime.
                    For Each dr As DataRow In dtDaysOfValidity.Rows
                        Dim _year As Integer = CInt(CStr(dr("Year")))
                        Dim _currentYear As Integer = CInt(System.DateTime.Now.ToString("yyyy"))
                        If _currentYear <> _year Then
                            Throw New Exception("No se puede crear el Pedido Extemporáneo. El cliente no se encuentra en el año/mes configurado en la regla de pedido. ")
                        End If

                        Dim _week As String = CStr(dr("WeekYear"))
                        ' "03, 04,05" splits and trims to "03", "04" and "05". listaWeek keeps
                        ' growing across rule rows, so later rows are checked against the union of
                        ' the weeks seen so far.
                        Dim _weekList() As String = _week.Split(",")
                        For i As Integer = 0 To _weekList.Length - 1
                            listaWeek.Add(_weekList(i).Trim())
                        Next

                        For Each drRule As DataRow In dtRulesOrder.Rows
                            ' Substring(4) drops the year, so "202405" adds "05". listaWeekOrder
                            ' also accumulates, so each check covers every order week collected so
                            ' far.
                            listaWeekOrder.Add(CStr(drRule("CurrentYearWeek")).Substring(4))
                            Dim noMatchesOrdler As List(Of String) = listaWeekOrder.Except(listaWeek).ToList()

                            ' Except leaves the order weeks missing from the rule's week list. A
                            ' single missing week rejects the whole upload.
                            If noMatchesOrdler.Count > 0 Then
                                Throw New Exception("No se puede crear el Pedido Extemporáneo. El cliente no se encuentra en el año/mes configurado en la regla de pedido. ")
                            End If

                            Dim ruleSummerCampaign = CInt(CStr(drRule("CurrentYearWeek")))

                            ' "N/A" in WeekStoneInitial disables the lower-bound check. Only the
                            ' upload's last week is then recorded for the final-week check below.
                            If CStr(dr("WeekStoneInitial")) <> "N/A" Then
                                Dim stoneInitialWeekRule As Integer = CInt(CStr(dr("WeekStoneInitial")))
                                Dim weekRules = dbManagerGeneral.ValidateWeek(ruleSummerCampaign, stoneInitialWeekRule)
                                ' The latest WeeklyCalendarId returned by ValidateWeek for the
                                ' campaign week and the rule's initial stone week is the earliest
                                ' week the upload may start at.
                                Dim weekStoneInitialRule As Integer = CInt(weekRules.AsEnumerable().OrderByDescending(Function(p) p.Field(Of Int32)("WeeklyCalendarId")).Select(Function(p) p.Field(Of Int32)("WeeklyCalendarId")).FirstOrDefault().ToString())
                                ' Weeks are ordered as text, so the Week column must be a string.
                                ' Equal-width values such as "202405" sort numerically, but "9"
                                ' would sort after "10".
                                Dim weekStoneInitialOrder As Integer = CInt(dt.AsEnumerable().OrderBy(Function(p) p.Field(Of String)("Week")).Select(Function(p) p.Field(Of String)("Week")).FirstOrDefault().ToString())
                                weekStoneInitialSummerCampaign = CInt(dt.AsEnumerable().OrderByDescending(Function(p) p.Field(Of String)("Week")).Select(Function(p) p.Field(Of String)("Week")).FirstOrDefault().ToString())
                                ' Example: the upload starts at 202403 and the rule allows 202405
                                ' at the earliest, so 202403 < 202405 and the upload is rejected.
                                If weekStoneInitialOrder < weekStoneInitialRule Then
                                    Throw New Exception("No se puede crear el Pedido Extemporáneo. La semana en piedra inicial del Archivo es menor a lo configurado en la regla de pedido. ")
                                End If
                            Else
                                weekStoneInitialSummerCampaign = CInt(dt.AsEnumerable().OrderByDescending(Function(p) p.Field(Of String)("Week")).Select(Function(p) p.Field(Of String)("Week")).FirstOrDefault().ToString())
                            End If


                            ' The "N/A" test reads column 7 of the first rule row, while the limit
                            ' itself comes from the current row's WeekStoneFinal.
                            If dtDaysOfValidity.Rows(0).Item(7).ToString() <> "N/A" Then
                                Dim stoneFinalWeekRule As Integer = CInt(CStr(dr("WeekStoneFinal")))
                                Dim weekRulesFinal = dbManagerGeneral.ValidateWeek(ruleSummerCampaign, stoneFinalWeekRule)
                                Dim weekStoneFinalRuleCounter As Integer = dt.Columns.Count - 1
                                Dim weekStoneFinalRule As Integer = CInt(weekRulesFinal.AsEnumerable().OrderByDescending(Function(p) p.Field(Of Int32)("WeeklyCalendarId")).Select(Function(p) p.Field(Of Int32)("WeeklyCalendarId")).FirstOrDefault().ToString())
                                ' The upload's last week must not pass the latest WeeklyCalendarId
                                ' that ValidateWeek returns for the final stone week. For example,
                                ' a last week of 202420 against a limit of 202418 throws.
                                If weekStoneInitialSummerCampaign > weekStoneFinalRule Then
                                    Throw New Exception("No se puede crear el Pedido Extemporáneo. La semana en piedra final del pedido es diferente a lo configurado en la regla de pedido " + weekStoneFinalRule.ToString() + ". Si su pedido tiene mas de 16 semana debe subirlo por archivo y no por pantalla ")
                                End If
                            End If
                        Next
                    Next
                Else
                    Throw New Exception("No se puede crear el Pedido Extemporáneo. El cliente no tiene una regla definida. ")
                End If

            End If

        Catch ex As Exception
            Throw ex
        End Try

        ' Opened only after validation passes. The Finally block below closes and disposes it on
        ' both commit and rollback.
        vConnection.Open()

        For Each row As DataRow In dt.Rows
            ' Empty substitution ids are turned into DBNull so the table parameter sends NULL
            ' instead of an empty value. This changes the caller's DataTable in place.
            If String.IsNullOrEmpty(row.Item("SubstitutionWeeklyFlowerQuantityId")) Then
                row.Item("SubstitutionWeeklyFlowerQuantityId") = DBNull.Value
            End If
        Next

        vTransaction = vConnection.BeginTransaction
        Try
            Dim vReturnValue As Integer
            vCommand.Connection = vConnection
            vCommand.Transaction = vTransaction
            vCommand.CommandType = CommandType.StoredProcedure

            ' The timeout is 3600 seconds, one hour, for the procedure that processes the whole
            ' weekly table.
            vCommand.CommandTimeout = 60 * 60
            vCommand.CommandText = "SaveTradeNegotiation"
            vCommand.Parameters.AddWithValue("@WeeklyFlowerQuantities", dt)
            vCommand.Parameters.AddWithValue("@TradeNegotiationId", TradeNegotiationId)
            vCommand.Parameters.AddWithValue("@NegotiationStageTypeId", NegotiationStageTypeId)
            vCommand.Parameters.AddWithValue("@CustomerId", CustomerId)
            vCommand.Parameters.AddWithValue("@UserId", UserId)
            vCommand.Parameters.AddWithValue("@SenderType", 0)
            vCommand.Parameters.AddWithValue("@ParentTradeNegotiationStageId", ParentTradeNegotiationStageId)
            vCommand.Parameters.AddWithValue("@StarDateTime", StarDateTime)
            vCommand.Parameters.AddWithValue("@EndDateTime", EndDateTime)
            vCommand.Parameters.AddWithValue("@DayRule", DayRule)

            ' The result is the row count the procedure reports. If the procedure reports none (0,
            ' or -1 when counting is off), the method returns False even though the transaction
            ' was committed.
            vReturnValue = vCommand.ExecuteNonQuery()
            vTransaction.Commit()
            vCommand.Parameters.Clear()
            If vReturnValue > 0 Then
                vSuccess = True
            Else
                vSuccess = False
            End If
        Catch ex As Exception
            ' Any error during execution or commit is rolled back and turned into a False result.
            ' The exception itself is not passed on.
            vCommand.Parameters.Clear()
            vTransaction.Rollback()
        Finally
            vConnection.Close()
            vConnection.Dispose()
            vCommand.Dispose()
            vTransaction.Dispose()
        End Try
        Return vSuccess
    End Function

    ''' <summary>
    ''' Saves a stage's weekly quantities with a validity period in days. For a new stage
    ''' (TradeNegotiationStageId = -1), that period comes from the customer's rule. For an existing
    ''' stage it can come from the parent stage, and order uploads must keep the stored first and
    ''' last week.
    ''' </summary>
    Public Function SaveTradeNegotiationStage(ByVal dt As System.Data.DataTable, ByVal TradeNegotiationStageId As Integer, ByVal NegotiationStageTypeId As Integer, ByVal CustomerId As Integer, ByVal UserId As Integer) As Boolean
        Dim vConnection As New SqlConnection(ConnectionString)
        Dim vTransaction As SqlTransaction
        Dim vCommand As New SqlCommand
        Dim vSuccess As Boolean = False
        vConnection.Open()

        Dim _DaysValidity As Integer
        ' When several rule rows come back, the last row's DaysValidity wins. With no rows,
        ' _DaysValidity stays 0.
        Dim data As DataTable = GetDaysOfValidity(NegotiationStageTypeId, CustomerId)

        If data.Rows.Count > 0 Then
            For Each dr As DataRow In data.Rows
                Dim DaysValidity As Integer = Integer.Parse(CStr(dr("DaysValidity")))
                _DaysValidity = DaysValidity
            Next
        End If

        Dim dtPropagationSettings As DataTable = ExcludeANegotiationStatus()

        ' When an existing stage is edited and ExtemporaneousReplace is the text "False", the
        ' parent stage's validity replaces the customer's rule. dtPropagationSettings must have at least one
        ' row.
        If Not (TradeNegotiationStageId = -1) And (dtPropagationSettings.Rows(0).Item("ExtemporaneousReplace") = "False") Then
            ' An existing stage takes the parent's validity instead. If the parent query returns
            ' no rows, the validity sent becomes 0, not the customer's value.
            Dim dtParentValidity As DataTable = GetDaysOfValidityParent(TradeNegotiationStageId)
            Dim ChildDaysValidity As Integer = 0

            For Each dr As DataRow In dtParentValidity.Rows
                ChildDaysValidity = Convert.ToInt32(CStr(dr("DaysValidity")))
            Next

            _DaysValidity = ChildDaysValidity
        End If

        Dim Forecast As Integer = 1
        Dim Order As Integer = 2

        ' VB's And evaluates every operand, so the settings row is read even for new stages. This
        ' is why the settings table must not be empty.
        If NegotiationStageTypeId = Order And (dtPropagationSettings.Rows(0).Item("ExtemporaneousReplace") = "False") And Not (TradeNegotiationStageId = -1) Then

            Dim dtStoredNegotiation As DataTable = GetTradeNegotiation(CStr(TradeNegotiationStageId))
            ' Compute returns an Object that is implicitly converted to Integer. These are the
            ' first and last weeks already stored for the stage.
            Dim weekInitial As Integer = dtStoredNegotiation.Compute("min(Week)", "")
            Dim weekFinal As Integer = dtStoredNegotiation.Compute("max(Week)", "")
            Dim weekInitialExtemporaneous As Integer = dt.Compute("min(Week)", "")
            Dim weekFinalExtemporaneous As Integer = dt.Compute("max(Week)", "")

            ' Example: the stored stage spans weeks 10 to 20 and the upload spans 10 to 19. The
            ' first check passes and the second throws with 20. These throws happen outside the
            ' Try, so they reach the caller.
            If (weekInitialExtemporaneous <> weekInitial) Then
                Throw New Exception("La primera semana del extemporaneo debe ser igual a " & weekInitial.ToString & ".")
            End If

            If (weekFinalExtemporaneous <> weekFinal) Then
                Throw New Exception("La ultima semana del extemporaneo debe ser igual a " & weekFinal.ToString & ".")
            End If

        End If

        ' Same blank-to-DBNull normalization as in SaveTradeNegotiation, done here after the week
        ' checks.
        For Each row As DataRow In dt.Rows
            If String.IsNullOrEmpty(row.Item("SubstitutionWeeklyFlowerQuantityId")) Then
                row.Item("SubstitutionWeeklyFlowerQuantityId") = DBNull.Value
            End If
        Next


        vTransaction = vConnection.BeginTransaction
        Try
            Dim vReturnValue As Integer
            vCommand.Connection = vConnection
            vCommand.Transaction = vTransaction
            vCommand.CommandType = CommandType.StoredProcedure

            ' The timeout is 300 seconds, shorter than the one-hour limit of the other saves.
            vCommand.CommandTimeout = 60 * 5
            vCommand.CommandText = "SaveTradeNegotiationStage"
            vCommand.Parameters.AddWithValue("@WeeklyFlowerQuantities", dt)
            vCommand.Parameters.AddWithValue("@TradeNegotiationStageId", TradeNegotiationStageId)
            vCommand.Parameters.AddWithValue("@NegotiationStageTypeId", NegotiationStageTypeId)
            vCommand.Parameters.AddWithValue("@CustomerId", CustomerId)
            vCommand.Parameters.AddWithValue("@UserId", UserId)
            vCommand.Parameters.AddWithValue("@DaysValidity", _DaysValidity)

            vReturnValue = vCommand.ExecuteNonQuery()
            vTransaction.Commit()
            vCommand.Parameters.Clear()
            If vReturnValue > 0 Then
                vSuccess = True
            Else
                vSuccess = False
            End If
        Catch ex As Exception
            vCommand.Parameters.Clear()
            vTransaction.Rollback()
        Finally
            vConnection.Close()
            vConnection.Dispose()
            vCommand.Dispose()
            vTransaction.Dispose()
        End Try
        Return vSuccess
    End Function

    ''' <summary>
    ''' Saves a substitution table without any rule validation, through a procedure that takes the
    ''' same parameters as SaveTradeNegotiation's but with fixed placeholder values.
    ''' </summary>
    Public Function SaveTradeNegotiationStageSustitutions(ByVal dt As System.Data.DataTable, ByVal TradeNegotiationStageId As Integer, ByVal NegotiationStageTypeId As Integer, ByVal CustomerId As Integer, ByVal UserId As Integer) As Boolean
        Dim vConnection As New SqlConnection(ConnectionString)
        Dim vTransaction As SqlTransaction
        Dim vCommand As New SqlCommand
        Dim vSuccess As Boolean = False
        vConnection.Open()

        Dim _DaysValidity As Integer = 0

        For Each row As DataRow In dt.Rows
            If String.IsNullOrEmpty(row.Item("SubstitutionWeeklyFlowerQuantityId")) Then
                row.Item("SubstitutionWeeklyFlowerQuantityId") = DBNull.Value
            End If
        Next

        vTransaction = vConnection.BeginTransaction
        Try
            Dim vReturnValue As Integer
            vCommand.Connection = vConnection
            vCommand.Transaction = vTransaction
            vCommand.CommandType = CommandType.StoredProcedure

            vCommand.CommandTimeout = 60 * 60
            vCommand.CommandText = "SaveTradeNegotiationSustitutions"
            vCommand.Parameters.AddWithValue("@WeeklyFlowerQuantities", dt)
            ' -1 is sent for both the negotiation and the parent stage ids, whatever the caller
            ' passes.
            vCommand.Parameters.AddWithValue("@TradeNegotiationId", -1)
            vCommand.Parameters.AddWithValue("@NegotiationStageTypeId", NegotiationStageTypeId)
            vCommand.Parameters.AddWithValue("@CustomerId", CustomerId)
            vCommand.Parameters.AddWithValue("@UserId", UserId)
            vCommand.Parameters.AddWithValue("@SenderType", 0)
            vCommand.Parameters.AddWithValue("@ParentTradeNegotiationStageId", -1)
            ' Both dates are the current time formatted with the thread's culture, so the
            ' procedure receives culture-dependent text. DayRule is always 0 here.
            vCommand.Parameters.AddWithValue("@StarDateTime", DateTime.Now.ToString)
            vCommand.Parameters.AddWithValue("@EndDateTime", DateTime.Now.ToString)
            vCommand.Parameters.AddWithValue("@DayRule", _DaysValidity)

            vReturnValue = vCommand.ExecuteNonQuery()
            vTransaction.Commit()
            vCommand.Parameters.Clear()
            If vReturnValue > 0 Then
                vSuccess = True
            Else
                vSuccess = False
            End If
        Catch ex As Exception
            vCommand.Parameters.Clear()
            vTransaction.Rollback()
        Finally
            vConnection.Close()
            vConnection.Dispose()
            vCommand.Dispose()
            vTransaction.Dispose()
        End Try
        Return vSuccess
    End Function


    Public Function SaveSustitutionsNewModel(ByVal WeeklyFlowerParentAndChild As String, ByVal ValidDays As Integer, ByVal CustomerId As Integer, ByVal UserId As Integer, ByVal StatusId As Integer) As Boolean
        Dim vConnection As New SqlConnection(ConnectionString)
        Dim vTransaction As SqlTransaction
        Dim vCommand As New SqlCommand
        Dim vSuccess As Boolean = False

        vConnection.Open()
        vTransaction = vConnection.BeginTransaction
        Try
            Dim vReturnValue As Integer
            vCommand.Connection = vConnection
            vCommand.Transaction = vTransaction
            vCommand.CommandType = CommandType.StoredProcedure

            vCommand.CommandTimeout = 60 * 60
            vCommand.CommandText = "SaveSustitutionsParentAndChild"
            ' The string is passed through as it is, so its format is whatever the procedure
            ' expects.
            vCommand.Parameters.AddWithValue("@ParentAndChildJSON", WeeklyFlowerParentAndChild)
            vCommand.Parameters.AddWithValue("@ValidDays", ValidDays)
            vCommand.Parameters.AddWithValue("@CustomerId", CustomerId)
            vCommand.Parameters.AddWithValue("@UserId", UserId)
            vCommand.Parameters.AddWithValue("@StatusId", StatusId)

            vReturnValue = vCommand.ExecuteNonQuery()
            vTransaction.Commit()
            vCommand.Parameters.Clear()
            If vReturnValue > 0 Then
                vSuccess = True
            Else
                vSuccess = False
            End If
        Catch ex As Exception
            vCommand.Parameters.Clear()
            vTransaction.Rollback()
        Finally
            vConnection.Close()
            vConnection.Dispose()
            vCommand.Dispose()
            vTransaction.Dispose()
        End Try
        Return vSuccess
    End Function

    ''' <summary>
    ''' Same pattern as SaveSustitutionsNewModel, but it targets the counter-proposal procedure and
    ''' identifies the order and negotiation by integer ids.
    ''' </summary>
    Public Function SaveSustitutionsNewModelCounterProposal(ByVal WeeklyFlowerParentAndChild As String, ByVal OrderId As Integer, ByVal CustomerId As Integer, ByVal UserId As Integer, negotiation As Integer) As Boolean
        Dim vConnection As New SqlConnection(ConnectionString)
        Dim vTransaction As SqlTransaction
        Dim vCommand As New SqlCommand
        Dim vSuccess As Boolean = False

        vConnection.Open()
        vTransaction = vConnection.BeginTransaction
        Try
            Dim vReturnValue As Integer
            vCommand.Connection = vConnection
            vCommand.Transaction = vTransaction
            vCommand.CommandType = CommandType.StoredProcedure

            vCommand.CommandTimeout = 60 * 60
            vCommand.CommandText = "SaveSustitutionsParentAndChildCounterProposal"
            vCommand.Parameters.AddWithValue("@WeeklyFlowerParentAndChild", WeeklyFlowerParentAndChild)
            vCommand.Parameters.AddWithValue("@OrderId", OrderId)
            vCommand.Parameters.AddWithValue("@CustomerId", CustomerId)
            vCommand.Parameters.AddWithValue("@UserId", UserId)
            vCommand.Parameters.AddWithValue("@negotiation", negotiation)

            vReturnValue = vCommand.ExecuteNonQuery()
            vTransaction.Commit()
            vCommand.Parameters.Clear()
            If vReturnValue > 0 Then
                vSuccess = True
            Else
                vSuccess = False
            End If
        Catch ex As Exception
            vCommand.Parameters.Clear()
            vTransaction.Rollback()
        Finally
            vConnection.Close()
            vConnection.Dispose()
            vCommand.Dispose()
            vTransaction.Dispose()
        End Try
        Return vSuccess
    End Function

    ''' <summary>
    ''' Returns code, variety, week and integer quantity for each weekly flower quantity linked to
    ''' the stage. SaveTradeNegotiationStage uses it to take the stored minimum and maximum Week.
    ''' </summary>
    Public Function GetTradeNegotiation(ByVal TradeNegotiationStageId As String) As DataTable
        Dim dtresults As DataTable = New DataTable()
        Try
            ' Parsing and re-formatting with the invariant culture means only an integer's digits
            ' are joined into the SQL. Non-numeric input throws FormatException before any query
            ' runs.
            Dim stageId As String = Integer.Parse(TradeNegotiationStageId).ToString(CultureInfo.InvariantCulture)
            ' The inner join with tblFlowersCodes yields one row per code, so a variety with two
            ' codes appears twice for the same week.
            dtresults = GetDataTable("SELECT C.Code,F.Variety,Q.Week,CAST(Q.Quantity AS INT) Quantity FROM tblTradeNegotiationStagesWeeklyFlowerQuantities TSW INNER JOIN tblWeeklyFlowerQuantities AS Q ON TSW.WeeklyFlowerQuantityId = Q.WeeklyFlowerQuantityId INNER JOIN tblFlowers AS F ON Q.FlowerVarietyId=F.FlowerId  INNER JOIN tblFlowersCodes AS C ON F.FlowerId=C.FlowerId WHERE  TSW.TradeNegotiationStageId =" & stageId)
        Catch ex As Exception
            Throw ex
        End Try

        Return dtresults
    End Function

    ''' <summary>
    ''' Returns joined negotiation and stage rows for one customer and stage type whose
    ''' TradeNegotiationStatusId is 1 or 2. Both ids go through the same integer normalization as
    ''' GetTradeNegotiation.
    ''' </summary>
    Public Function GetActiveProposal(ByVal NegotiationStageType As String, ByVal CustomerId As String) As DataTable
        Dim dtresults As DataTable = New DataTable()
        Try
            Dim customerIdValue As String = Integer.Parse(CustomerId).ToString(CultureInfo.InvariantCulture)
            Dim stageTypeValue As String = Integer.Parse(NegotiationStageType).ToString(CultureInfo.InvariantCulture)
            ' SELECT * across the join returns the columns of both tables, including
            ' TradeNegotiationId from each.
            dtresults = GetDataTable(" SELECT * FROM tbltradenegotiations   INNER JOIN tblTradeNegotiationStages ON tbltradenegotiations.TradeNegotiationId = tblTradeNegotiationStages.TradeNegotiationId WHERE CustomerId=" & customerIdValue & " AND NegotiationStageTypeId = " & stageTypeValue & " AND TradeNegotiationStatusId  IN(1,2) ")
        Catch ex As Exception
            Throw ex
        End Try

        Return dtresults
    End Function

End Class
