' Builds label printer command strings for employees and scanner command cards, loads the label
' script templates they fill, lists active employees and their daily attendance, and inserts daily
' time records. Each label method first reads the company row and usually one employee row, then
' either builds a fixed command string or fills placeholders in a template loaded by id. Templates
' hold three label slots, so the loops repeat whole templates and append the copies. The query
' methods pass caller text through SafeIdList, SafeSortMode and SafeSortColumn before it reaches
' the SQL, while SaveEmployeeDailyTimes sends its values as parameters.
Imports JalriNo.DataAccess

Partial Public Class DataManagerHumanResources
    Inherits DataManagerCommon


#Region "DIARIO"
    'FUNCION PARA IMPRIMIR UN LABEL RAPIDO DE EMPLEADO
#Region "Http"
    ''' <summary>
    ''' Sends one employee identification label straight to the printer tied to printing task 6 and
    ''' returns whether that print call reported success; False is also returned when there is
    ''' nothing to send.
    ''' </summary>
    Public Function PrintEmployeeLabel(EmployeeId As Integer) As Boolean

        Dim EmployeeRow, CompanyRow As DataRow
        Dim Command, templatestr As String
        Dim DataManagerCompany As New DataManagerCompanies(_ApplicationConfiguration)
        ' Only the first row of company 0 is read, and the company name from it is used only in
        ' the fixed header; GetEmployee must return at least one row or Rows(0) throws.
        CompanyRow = DataManagerCompany.GetCompanyInfo(0).Rows.Item(0)
        EmployeeRow = GetEmployee(EmployeeId).Rows(0)

        Command = ""
        ' The fixed command is assembled first and is only a fallback: if the printer model has a
        ' template, the whole string is discarded below.
        Command = Command & Chr(2) & "Kf0040" 'Extended Memory Mode

        'INICIO DE LA ETIQUETA NUEVA--------------------------------
        Command = Command & Chr(2) & "L"
        ' Each field line below is a code string whose spaces are stripped by Replace, so "2450
        ' 001l 0390 0002" is sent as one run of characters, followed by the text and a carriage
        ' return.
        Command = Command & "D11" & vbCr

        'LINEA HORIZONTAL DE SEPARACION DE ENCABEZADOS
        Command = Command &
        ("1X1" & "10000" & " " & "2450 001l 0390 0002").Replace(" ", "") & vbCr
        'LINEA HORIZONTAL DE SEPARACION LATERAL 
        Command = Command &
        ("1X1" & "10000" & " " & "1100 001l 0390 0002").Replace(" ", "") & vbCr
        'COMANDO PARA EL ENCABEZADO DE LA ETIQUETA
        Command = Command &
           ("191" &
           "1S" &
           "000" & " " & "2500" & " " & "0060" & " " & "0350" & " " & "045").Replace(" ", "") &
           CType(CompanyRow("Name"), String).Trim + " " & "Identification" & vbCr

        'COMANDO PARA IMPRIMIR EL DEP
        Command = Command &
           ("191" &
           "1S" &
           "000" & " " & "2300" & " " & "0060" & " " & "0300" & " " & "040").Replace(" ", "") &
           "Department: " + CType(EmployeeRow("Department"), String).Trim & vbCr
        'COMANDO PARA el nombre del EMPLEADO
        Command = Command &
           ("191" &
           "1S" &
           "000" & " " & "2100" & " " & "0060" & " " & "0300" & " " & "040").Replace(" ", "") &
           "Name: " + CType(EmployeeRow("FirstName"), String).Trim & " " + CType(EmployeeRow("LastName"), String).Trim & vbCr
        'COMANDO PARA ESCRIBIR EL CODIGO DE BARRAS
        Command = Command &
           ("1D" &
           "84" &
   "0450" & " " & "1500" & " " & "005").Replace(" ", "") &
           Format(EmployeeId, "#0000000000") & vbCr

        ' The "E" line closes the fixed label started by the Chr(2) "L" line above; the label is
        ' not complete without it.
        Command = Command & "E" & vbCr
        'FIN DE LA ETIQUETA NUEVA-------------------------------------
        Dim PrinterModelId As Integer
        ' The serial and model variables start empty or zero and are handed to
        ' GetPrinterByPrintingTask with task 6; their values afterwards pick the template and the
        ' target printer.
        Dim PrinterSerialId As String = ""
        Dim dataManagerPrint As DataManagerPrinting
        dataManagerPrint = New DataManagerPrinting(_ApplicationConfiguration)
        Dim templateEmployeeLabelScript As String = ""
        'Buscamos Serial y ModelId de la Impresora Associada a la Estacion de Recepcion Escogida
        DataManagerCompany.GetPrinterByPrintingTask(6, PrinterSerialId, PrinterModelId, -1)

        'Escogemos del Catalogo de MOdelos de Impresora el Template del Script Especifico al comando a imprimir 
        templateEmployeeLabelScript = dataManagerPrint.GetEmployeeLabelTemplate(PrinterModelId)
        ' An empty template means the model has no script, so the hard-coded command built above
        ' is what gets printed.
        If templateEmployeeLabelScript <> "" Then
            'Reemplazamos los valores recibidos en el Template para generar el comando que vamos a imprimir   
            Command = "" 'final command for the printer
            ' The template path fills only the department, name and barcode placeholders; the
            ' company name used in the fixed header has no placeholder here.
            templatestr = templateEmployeeLabelScript 'Printer Script Template
            templatestr = templatestr.Replace("<Department>", CType(EmployeeRow("Department"), String).Trim)
            templatestr = templatestr.Replace("<Employee>", CType(EmployeeRow("FirstName"), String).Trim + " " + CType(EmployeeRow("LastName"), String).Trim)
            ' The barcode text is the employee id zero-padded to ten digits, for example 1234
            ' becomes "0000001234", matching the fixed command's barcode line.
            templatestr = templatestr.Replace("<EmployeeBarCode>", Format(EmployeeId, "#0000000000"))
            Command = templatestr
        End If

        'Travez del Servicio Enviamos Comando a Impresora escogida para imprimir el Script
        Dim OK As Boolean = False 'Default para saber si se imprimio con exito el comando
        ' The print call is made only when there is text to send, so OK stays False when the
        ' command is empty.
        If (Command <> "") Then OK = dataManagerPrint.Print(PrinterSerialId, Command)
        'retornamos el Comando Impreso
        Return OK

    End Function
#End Region

#Region "Websocket"
    ''' <summary>
    ''' Builds the same label as PrintEmployeeLabel but returns the command text instead of printing
    ''' it, and takes the printer model from the caller.
    ''' </summary>
    Public Function PrintEmployeeLabelString(EmployeeId As Integer, SelectedPrinterModelId As Integer) As String
        Dim EmployeeRow, CompanyRow As DataRow
        Dim Command, templatestr As String
        Dim DataManagerCompany As New DataManagerCompanies(_ApplicationConfiguration)
        CompanyRow = DataManagerCompany.GetCompanyInfo(0).Rows.Item(0)
        EmployeeRow = GetEmployee(EmployeeId).Rows(0)

        Command = ""
        Command = Command & Chr(2) & "Kf0040" 'Extended Memory Mode

        'INICIO DE LA ETIQUETA NUEVA--------------------------------
        Command = Command & Chr(2) & "L"
        Command = Command & "D11" & vbCr

        'LINEA HORIZONTAL DE SEPARACION DE ENCABEZADOS
        Command = Command &
        ("1X1" & "10000" & " " & "2450 001l 0390 0002").Replace(" ", "") & vbCr
        'LINEA HORIZONTAL DE SEPARACION LATERAL 
        Command = Command &
        ("1X1" & "10000" & " " & "1100 001l 0390 0002").Replace(" ", "") & vbCr
        'COMANDO PARA EL ENCABEZADO DE LA ETIQUETA
        Command = Command &
           ("191" &
           "1S" &
           "000" & " " & "2500" & " " & "0060" & " " & "0350" & " " & "045").Replace(" ", "") &
           CType(CompanyRow("Name"), String).Trim + " " & "Identification" & vbCr

        'COMANDO PARA IMPRIMIR EL DEP
        Command = Command &
           ("191" &
           "1S" &
           "000" & " " & "2300" & " " & "0060" & " " & "0300" & " " & "040").Replace(" ", "") &
           "Department: " + CType(EmployeeRow("Department"), String).Trim & vbCr
        'COMANDO PARA el nombre del EMPLEADO
        Command = Command &
           ("191" &
           "1S" &
           "000" & " " & "2100" & " " & "0060" & " " & "0300" & " " & "040").Replace(" ", "") &
           "Name: " + CType(EmployeeRow("FirstName"), String).Trim & " " + CType(EmployeeRow("LastName"), String).Trim & vbCr
        'COMANDO PARA ESCRIBIR EL CODIGO DE BARRAS
        Command = Command &
           ("1D" &
           "84" &
   "0450" & " " & "1500" & " " & "005").Replace(" ", "") &
           Format(EmployeeId, "#0000000000") & vbCr

        Command = Command & "E" & vbCr
        'FIN DE LA ETIQUETA NUEVA-------------------------------------
        Dim PrinterModelId As Integer
        Dim PrinterSerialId As String = ""
        Dim dataManagerPrint As DataManagerPrinting
        dataManagerPrint = New DataManagerPrinting(_ApplicationConfiguration)
        Dim templateEmployeeLabelScript As String = ""
        'Buscamos Serial y ModelId de la Impresora Associada a la Estacion de Recepcion Escogida
        DataManagerCompany.GetPrinterByPrintingTask(6, PrinterSerialId, PrinterModelId, -1)
        ' The model id read from the task 6 lookup is replaced by the caller's choice, so the
        ' selected model alone decides which template is used.
        PrinterModelId = SelectedPrinterModelId

        'Escogemos del Catalogo de MOdelos de Impresora el Template del Script Especifico al comando a imprimir 
        templateEmployeeLabelScript = dataManagerPrint.GetEmployeeLabelTemplate(PrinterModelId)
        ' With no template for the selected model, the caller receives the hard-coded command
        ' built above.
        If templateEmployeeLabelScript <> "" Then
            'Reemplazamos los valores recibidos en el Template para generar el comando que vamos a imprimir   
            Command = "" 'final command for the printer
            templatestr = templateEmployeeLabelScript 'Printer Script Template
            templatestr = templatestr.Replace("<Department>", CType(EmployeeRow("Department"), String).Trim)
            templatestr = templatestr.Replace("<Employee>", CType(EmployeeRow("FirstName"), String).Trim + " " + CType(EmployeeRow("LastName"), String).Trim)
            templatestr = templatestr.Replace("<EmployeeBarCode>", Format(EmployeeId, "#0000000000"))
            Command = templatestr
        End If

        'retornamos el Comando
        Return Command

    End Function
#End Region

#Region "Software Etiquetas"
    ''' <summary>
    ''' Returns the concatenated script for repeated employee box labels built from template 3;
    ''' nothing is printed here.
    ''' </summary>
    Public Function PrintPackingLabelsString(ByVal EmployeeId As Integer, ByVal CantidadLabels As Integer, ByVal SelectedPrinterModelId As Integer) As String
        Dim EmployeeRow, CompanyRow As DataRow
        Dim DataManagerCompany As New DataManagerCompanies(_ApplicationConfiguration)
        Dim DataManagerPrinting As New DataManagerPrinting(_ApplicationConfiguration)
        Dim templatestr As String = String.Empty
        Dim command As String = String.Empty
        Dim commandFinal As String = String.Empty
        Dim i As Integer

        CompanyRow = DataManagerCompany.GetCompanyInfo(0).Rows.Item(0)
        ' The employee row must exist, as Rows(0) is read without a count check.
        EmployeeRow = GetEmployee(EmployeeId).Rows(0)

        'Buscamos el Template para Imprimir las etiquetas de Recepcion
        'Tomar en cuenta la imagen que debemos imprimir
        'Verificamos el numero de etiquetas que debemos imprimir 
        'Ejemplo en las cajas donde 200 de 6 y 6 etiquetas Debe imprimir 200 veces 6
        'Buscamos el Template de las Cajas
        templatestr = GetPostHarvestPrinterScriptTemplate(3)
        ' Each pass of template 3 fills three label slots, so the requested count is turned into a
        ' number of passes, rounded up so no requested label is missing:
        ' 600 gives 200 passes, 1 gives 1 (3 labels) and 7 gives 3 (9 labels).
        CantidadLabels = (CantidadLabels + 2) \ 3
        ' With an empty template each pass appends an empty string, so the result is empty.
        For i = 1 To CantidadLabels

            commandFinal = templatestr
            ' Slot text is the trimmed company code followed directly by the trimmed employee
            ' code, with no separator.
            commandFinal = commandFinal.Replace("<CompanyEmployeeCode1>", Trim(CompanyRow("Code").ToString()) + Trim(EmployeeRow("EmployeeCode").ToString()))
            commandFinal = commandFinal.Replace("<BOXID1>", EmployeeRow("EmployeeId").ToString())
            ' The printed text is the employee id padded to at least five digits, for example 42
            ' becomes "00042", while the BOXID placeholder gets the unpadded id.
            commandFinal = commandFinal.Replace("<BOXCODETEXT1>", Format(EmployeeRow("EmployeeId"), "#00000"))

            commandFinal = commandFinal.Replace("<CompanyEmployeeCode2>", Trim(CompanyRow("Code").ToString()) + Trim(EmployeeRow("EmployeeCode").ToString()))
            commandFinal = commandFinal.Replace("<BOXID2>", EmployeeRow("EmployeeId").ToString())
            commandFinal = commandFinal.Replace("<BOXCODETEXT2>", Format(EmployeeRow("EmployeeId"), "#00000"))

            commandFinal = commandFinal.Replace("<CompanyEmployeeCode3>", Trim(CompanyRow("Code").ToString()) + Trim(EmployeeRow("EmployeeCode").ToString()))
            commandFinal = commandFinal.Replace("<BOXID3>", EmployeeRow("EmployeeId").ToString())
            commandFinal = commandFinal.Replace("<BOXCODETEXT3>", Format(EmployeeRow("EmployeeId"), "#00000"))

            ' Each pass appends one filled copy of the template, so the result is the template
            ' repeated once per pass.
            command = command + commandFinal
        Next

        ' Assigning to the function name sets the return value.
        PrintPackingLabelsString = command
    End Function
    ''' <summary>
    ''' Returns the script for command cards, choosing template 5 for "CORT", template 6 for the
    ''' two-slot commands listed below, and template 1 for anything else.
    ''' </summary>
    Public Function PrintCommandLabelsString(ByVal CantidadLabels As Integer, ByVal CommandText As String,
                                             ByVal commandName As String, ByVal SelectedPrinterModelId As Integer,
                                             ByVal EmployeeName As String, ByVal Command As String) As String
        Dim CompanyRow As DataRow
        Dim DataManagerCompany As New DataManagerCompanies(_ApplicationConfiguration)
        Dim DataManagerPrinting As New DataManagerPrinting(_ApplicationConfiguration)
        Dim templatestr As String = String.Empty
        Dim ArrayLabels As String = String.Empty
        Dim templatestrScript As String = String.Empty
        Dim i As Integer
        Dim NumTemplate As Integer = 1
        ' Command is compared case-sensitively, so "cort" falls through to template 1.
        If Command = "CORT" Then
            NumTemplate = 5
        End If
        ' These eight commands use template 6, whose slots have no company code and which is
        ' filled by ScriptTemplate.
        If Command = "TABL" Or Command = "SAMP" Or Command = "SAVE" Or Command = "DELE" Or Command = "CLEA" Or Command = "LAST" Or
        Command = "NATI" Or Command = "ISSU" Then
            NumTemplate = 6
        End If
        'Buscamos el Template para Imprimir las etiquetas de Comando 37 y 38
        templatestr = GetPostHarvestCommandsPrinterScriptTemplate(NumTemplate)
        ' A count of 3 or 2 becomes one pass, since one template already holds that many labels;
        ' any other count is used as the number of passes, for example 5 gives five copies.
        If CantidadLabels = 3 Then
            'cantidad labels 
            CantidadLabels = CantidadLabels / 3
        ElseIf CantidadLabels = 2 Then
            CantidadLabels = CantidadLabels / 2
        End If

        CompanyRow = DataManagerCompany.GetCompanyInfo(0).Rows.Item(0)
        CommandText = CommandText.Trim()
        commandName = commandName.Trim()
        EmployeeName = EmployeeName.Trim()
        ' The command list here must match the one that chose template 6, or a template 6 script
        ' would go through the three-slot loop and keep its placeholders.
        If Command = "TABL" Or Command = "SAMP" Or Command = "SAVE" Or Command = "DELE" Or Command = "CLEA" Or Command = "LAST" Or
        Command = "NATI" Or Command = "ISSU" Then

            ' ScriptTemplate repeats the two-slot template once per pass.
            ArrayLabels = ScriptTemplate(templatestr, CantidadLabels, CommandText, commandName, EmployeeName)

        Else
            ' A count of zero or less skips the loop and returns an empty string.
            For i = 1 To CantidadLabels
                templatestrScript = templatestr
                'Reemplazamos los CompanyCode 
                templatestrScript = templatestrScript.Replace("<CompanyCode1>", Trim(CompanyRow("Code").ToString()))
                'Reemplazamos los TextComando 37 y 38
                templatestrScript = templatestrScript.Replace("<TextCommand1>", commandName)
                templatestrScript = templatestrScript.Replace("<TextCommandBAR1>", CommandText)
                templatestrScript = templatestrScript.Replace("<TextCommandName1>", EmployeeName)
                'Reemplazamos los CompanyCode 
                templatestrScript = templatestrScript.Replace("<CompanyCode2>", Trim(CompanyRow("Code").ToString()))
                'Reemplazamos los TextComando 37 y 38
                templatestrScript = templatestrScript.Replace("<TextCommand2>", commandName)
                templatestrScript = templatestrScript.Replace("<TextCommandBAR2>", CommandText)
                templatestrScript = templatestrScript.Replace("<TextCommandName2>", EmployeeName)
                'Reemplazamos los CompanyCode 
                templatestrScript = templatestrScript.Replace("<CompanyCode3>", Trim(CompanyRow("Code").ToString()))
                'Reemplazamos los TextComando 37 y 38
                templatestrScript = templatestrScript.Replace("<TextCommand3>", commandName)
                templatestrScript = templatestrScript.Replace("<TextCommandBAR3>", CommandText)
                templatestrScript = templatestrScript.Replace("<TextCommandName3>", EmployeeName)
                ' All three slots carry the same command and employee text, so each pass prints
                ' three identical cards.
                ArrayLabels = ArrayLabels + templatestrScript
            Next
        End If
        PrintCommandLabelsString = ArrayLabels
    End Function
    ''' <summary>
    ''' Fills the two command slots of the given script with the same text and appends one copy per
    ''' pass; no company code is inserted.
    ''' </summary>
    Private Function ScriptTemplate(ByVal PrinterScript As String, ByVal CantidadLabels As Integer, ByVal CommandText As String, ByVal commandName As String, ByVal EmployeeName As String) As String
        Dim command As String = String.Empty
        Dim commandFinal As String = String.Empty
        Dim i As Integer

        ' For example CantidadLabels 4 yields four copies, eight cards in all.
        For i = 1 To CantidadLabels
            commandFinal = PrinterScript
            commandFinal = commandFinal.Replace("<TextCommand1>", commandName)
            commandFinal = commandFinal.Replace("<TextCommandBAR1>", CommandText)
            commandFinal = commandFinal.Replace("<TextCommandName1>", EmployeeName)

            commandFinal = commandFinal.Replace("<TextCommand2>", commandName)
            commandFinal = commandFinal.Replace("<TextCommandBAR2>", CommandText)
            commandFinal = commandFinal.Replace("<TextCommandName2>", EmployeeName)

            ' Copies are appended in order, so the result is the template repeated CantidadLabels
            ' times.
            command = command + commandFinal
        Next
        ScriptTemplate = command
    End Function

    ''' <summary>
    ''' Fills template 7 from up to three JSON entries, each read by its commandName, CommandText
    ''' and EmployeeName properties, and returns one label script.
    ''' </summary>
    Public Function PrintCommandLabelsString(ByVal arrayLabels As IEnumerable(Of Newtonsoft.Json.Linq.JToken)) As String
        Dim CompanyRow As DataRow
        Dim DataManagerCompany As New DataManagerCompanies(_ApplicationConfiguration)
        Dim DataManagerPrinting As New DataManagerPrinting(_ApplicationConfiguration)
        Dim scriptBase As String = String.Empty
        Dim script As String = String.Empty
        Dim resultLabels As String = String.Empty
        Dim NumTemplate As Integer = 7
        'Buscamos el Template para Imprimir las etiquetas de Comando 37 y 38
        scriptBase = GetPostHarvestCommandsPrinterScriptTemplate(NumTemplate)
        CompanyRow = DataManagerCompany.GetCompanyInfo(0).Rows.Item(0)
        script = scriptBase
        ' An empty list gives an empty result, even though the template was loaded.
        If arrayLabels.Count > 0 Then
            'Reemplazamos los CompanyCode 
            script = script.Replace("<CompanyCode1>", Trim(CompanyRow("Code").ToString()))
            'Reemplazamos los TextComando 37 y 38
            script = script.Replace("<TextCommand1>", arrayLabels(0)("commandName").ToString())
            script = script.Replace("<TextCommandBAR1>", arrayLabels(0)("CommandText").ToString())
            script = script.Replace("<TextCommandName1>", arrayLabels(0)("EmployeeName").ToString())

            ' When the second entry is Nothing, its slot is blanked instead of filled.
            If (Not arrayLabels(1) Is Nothing) Then
                'Reemplazamos los CompanyCode 
                script = script.Replace("<CompanyCode2>", Trim(CompanyRow("Code").ToString()))
                'Reemplazamos los TextComando 37 y 38
                script = script.Replace("<TextCommand2>", arrayLabels(1)("commandName").ToString())
                script = script.Replace("<TextCommandBAR2>", arrayLabels(1)("CommandText").ToString())
                script = script.Replace("<TextCommandName2>", arrayLabels(1)("EmployeeName").ToString())
            Else
                ' Cuts the text that runs from the last "^FO300" up to, but not including, the
                ' last "^FO580" and puts a single space in its place, so the second slot prints
                ' nothing while the third slot's block stays.
                script = script.Replace(script.Substring(script.LastIndexOf("^FO300"), script.LastIndexOf("^FO580") - script.LastIndexOf("^FO300")), " ")
            End If

            ' The third entry is checked the same way as the second.
            If (Not arrayLabels(2) Is Nothing) Then
                'Reemplazamos los CompanyCode 
                script = script.Replace("<CompanyCode3>", Trim(CompanyRow("Code").ToString()))
                'Reemplazamos los TextComando 37 y 38
                script = script.Replace("<TextCommand3>", arrayLabels(2)("commandName").ToString())
                script = script.Replace("<TextCommandBAR3>", arrayLabels(2)("CommandText").ToString())
                script = script.Replace("<TextCommandName3>", arrayLabels(2)("EmployeeName").ToString())
            Else
                ' Cuts the text from the last "^FO580" up to, but not including, the last "^XZ",
                ' so the third slot is removed and the label end is kept.
                script = script.Replace(script.Substring(script.LastIndexOf("^FO580"), script.LastIndexOf("^XZ") - script.LastIndexOf("^FO580")), " ")
            End If
            ' At most one filled script is produced per call.
            resultLabels = resultLabels + script
        End If
        PrintCommandLabelsString = resultLabels
    End Function
    ''' <summary>
    ''' Loads a command card script by its SysLabelTypeTemplates id; callers get an empty string
    ''' when no row matches.
    ''' </summary>
    Public Function GetPostHarvestCommandsPrinterScriptTemplate(ByVal postHarvestCommandnLabelPrinterModelScriptId As Integer) As String
        Dim query, _ScriptTemplate As String
        _ScriptTemplate = String.Empty
        query = String.Empty

        'Buscamos El Template de Imprimir las Cajas
        query = "SELECT Script FROM SysLabelTypeTemplates WHERE SysLabelTypeTemplateId = " & postHarvestCommandnLabelPrinterModelScriptId.ToString()
        Dim dt As DataTable
        ' The id is an Integer formatted into the query, so only digits and a sign can reach the
        ' SQL text.
        dt = GetDataTable(query)
        If dt.Rows.Count > 0 Then
            ' Only the first matching row is used if the id matches several.
            _ScriptTemplate = dt.Rows(0)("Script").ToString()
        Else
            _ScriptTemplate = String.Empty
        End If
        Return _ScriptTemplate
    End Function
    ''' <summary>
    ''' Loads a box label script from tblPostHarvestLabelPrinterModelScripts by id, returning an
    ''' empty string when no row matches.
    ''' </summary>
    Public Function GetPostHarvestPrinterScriptTemplate(ByVal postHarvestReceptionLabelPrinterModelScriptId As Integer) As String
        Dim query, _ScriptTemplate As String
        _ScriptTemplate = String.Empty
        query = String.Empty

        'Buscamos El Template de Imprimir las Cajas
        query = "SELECT Script FROM tblPostHarvestLabelPrinterModelScripts WHERE PostHarvestReceptionLabelPrinterModelScriptId = " & postHarvestReceptionLabelPrinterModelScriptId.ToString()
        Dim dt As DataTable
        dt = GetDataTable(query)
        ' Only the first row's Script is read.
        If dt.Rows.Count > 0 Then
            _ScriptTemplate = dt.Rows(0)("Script").ToString()
        Else
            _ScriptTemplate = String.Empty
        End If
        Return _ScriptTemplate
    End Function
#End Region
    ''' <summary>
    ''' Returns employees of the company with salary type 0 who have no end date or whose end date
    ''' is on or after WorkDate, sorted by the cleaned column and direction.
    ''' </summary>
    Public Function GetActiveEmployees(ByVal CompanyId As Integer, ByVal WorkDate As Date, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim query As String
        query = ""
        query = query & "SELECT * FROM qryEmployees WHERE CompanyId = " + CompanyId.ToString()
        query = query & " AND SalaryTypeId = 0 "
        query = query & " AND (WorkEndDate IS NULL"
        ' The date is written as yyyyMMdd with the invariant culture, so the same text is produced
        ' under any current culture.
        query = query & " OR WorkEndDate > = '" & WorkDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "')"
        ' The sort column and direction go through the filters below before being placed in the
        ' ORDER BY text.
        query = query & " ORDER BY " + SafeSortColumn(SortBy) + " " + SafeSortMode(SortMode)
        Return GetDataTable(query)
    End Function
    ''' <summary>
    ''' Returns one row per employee with salary type 0 and no end date, holding the earliest Start
    ''' and latest Finish of that day's type 0 attendance entries; a "-1" filter argument turns that
    ''' filter off.
    ''' </summary>
    Public Function GetEmployeeDailyTimesAttendances(ByVal WorkDate As Date, ByVal SortBy As String, ByVal SortMode As String, ByVal EmploymentStatusId As Integer, ByVal DepartmentIds As String, ByVal WorkGroupsIds As String) As DataTable
        Dim query As String
        query = " Select DISTINCT "
        ' WorkDate is returned as text in the current culture's date format. The filters below
        ' pass it as yyyyMMdd, which SQL Server reads the same way under any setting.
        query = query & " TOP (100) PERCENT dbo.tblEmployees.EmployeeId, dbo.tblEmployees.FirstName AS Name, dbo.tblEmployees.LastName, '" & WorkDate & "' As WorkDate, '0' AS Type, "
        ' The two subqueries give null Start or Finish when the employee has no type 0 entry for
        ' the day.
        query = query & " (SELECT MIN(Start) AS Start "
        query = query & " FROM dbo.tblEmployeesDailyTimeAttendances AS tblEmployeesDailyTimeAttendances_1 "
        query = query & " WHERE(EmployeeId = dbo.tblEmployees.EmployeeId) AND (WorkDate = '" & WorkDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "' ) AND (Type = 0)) AS Start, "
        query = query & " (SELECT MAX(Finish) AS Finish "
        query = query & " FROM dbo.tblEmployeesDailyTimeAttendances AS tblEmployeesDailyTimeAttendances_2 "
        query = query & " WHERE(EmployeeId = dbo.tblEmployees.EmployeeId) AND (WorkDate = '" & WorkDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "') AND (Type = 0)) AS Finish"
        ' The right outer join keeps employees who are in no production group; DISTINCT collapses
        ' the duplicate rows an employee in several groups would produce.
        query = query & " FROM dbo.qryProductionGroupsAndEmployees RIGHT OUTER JOIN "
        query = query & " dbo.tblEmployees ON dbo.qryProductionGroupsAndEmployees.EmployeeId = dbo.tblEmployees.EmployeeId"
        ' Here only employees without an end date are kept, unlike GetActiveEmployees, which also
        ' keeps those whose end date is on or after WorkDate.
        query = query & " WHERE(dbo.tblEmployees.SalaryTypeId = 0) AND (dbo.tblEmployees.WorkEndDate IS NULL) "
        ' A department list such as "3, 5" becomes "3,5" inside the IN clause; a list with no
        ' numbers becomes NULL, which matches no rows.
        If DepartmentIds <> "-1" Then query = query + " AND ( tblEmployees.DepartmentId IN (" + SafeIdList(DepartmentIds) + ")) "
        ' EmploymentStatusId is an Integer, so it is placed directly in the text.
        If EmploymentStatusId <> -1 Then query = query + " AND (tblEmployees.EmploymentStatusId = " + EmploymentStatusId.ToString() + ") "
        ' The group filter applies to the joined group rows, so employees in no group are dropped
        ' whenever it is on.
        If WorkGroupsIds <> "-1" Then query = query + " AND (qryProductionGroupsAndEmployees.GroupId IN (" + SafeIdList(WorkGroupsIds) + ")) "
        ' The order is always by Name; the SortBy argument is not used here.
        query = query + " ORDER BY Name " + SafeSortMode(SortMode)
        Return GetDataTable(query)
    End Function

    'Deja solo los numeros enteros de una lista separada por comas
    Private Shared Function SafeIdList(ByVal ids As String) As String
        ' Keeps only the parts that parse as integers, for example "4, a, 7" gives "4,7".
        Dim result As New List(Of String)
        Dim id As Integer
        ' NULL is returned for a missing list and for a list with no numbers, so the IN clause
        ' still parses and matches nothing.
        If ids Is Nothing Then Return "NULL"
        For Each part As String In ids.Split(","c)
            If Integer.TryParse(part.Trim(), id) Then result.Add(id.ToString())
        Next
        If result.Count = 0 Then Return "NULL"
        Return String.Join(",", result)
    End Function

    'Solo se permite ASC o DESC como orden
    Private Shared Function SafeSortMode(ByVal sortMode As String) As String
        ' Matching ignores case and outer spaces, so " desc " gives "DESC".
        If sortMode IsNot Nothing AndAlso sortMode.Trim().ToUpper() = "DESC" Then Return "DESC"
        If sortMode IsNot Nothing AndAlso sortMode.Trim().ToUpper() = "ASC" Then Return "ASC"
        ' Any other value returns an empty string, which leaves the SQL default ascending order.
        Return ""
    End Function

    'Solo se permiten nombres de columnas
    Private Shared Function SafeSortColumn(ByVal sortBy As String) As String
        ' A missing column name gives an empty string.
        If sortBy Is Nothing Then Return ""
        ' Removes every character other than letters, digits, underscore, dot, square brackets,
        ' comma and space, so "LastName, FirstName" passes unchanged.
        Return System.Text.RegularExpressions.Regex.Replace(sortBy, "[^A-Za-z0-9_\.\[\], ]", "")
    End Function

    ''' <summary>
    ''' Inserts one daily time row and returns True when the insert runs, False when it throws.
    ''' </summary>
    Public Function SaveEmployeeDailyTimes(ByVal EmployeeDailyTime As EmployeeDailyTimes) As Boolean
        Dim SqlCmd As New System.Data.SqlClient.SqlCommand
        Dim sql As String
        Dim SqlCn As New System.Data.SqlClient.SqlConnection(_ApplicationConfiguration)

        sql = "INSERT INTO tblEmployeeDailyTimes "
        sql = sql & " ( EmployeeId, EmployeeName,  DateIn, DateOut, HoursWorked, Salary, WorkDate, DeductionTime, OverTimePolicy, DailyRegularTime, OverTimeFactor ) "
        sql = sql & " VALUES ( "
        ' The employee id is an Integer written into the text; every other value goes in as a
        ' parameter.
        sql = sql & EmployeeDailyTime.EmployeeId.ToString() + ", "
        sql = sql & " @EmployeeName, "
        sql = sql & " @DateIn, "
        sql = sql & " @DateOut, "
        sql = sql & " @HoursWorked, "
        sql = sql & " @Salary, "
        sql = sql & " @WorkDate, "
        sql = sql & " @DeductionTime, "
        sql = sql & " @OverTimePolicy, "
        sql = sql & " @DailyRegularTime, "
        sql = sql & " @OverTimeFactor"
        sql = sql & " ) "

        With SqlCmd
            .CommandType = CommandType.Text
            .CommandText = sql
            ' The name, numbers and dates are sent as parameters, so they do not depend on the
            ' current culture's format.
            .Parameters.AddWithValue("@EmployeeName", EmployeeDailyTime.EmployeeFirstName.ToString().Trim() + " " + EmployeeDailyTime.EmployeeLastName.ToString().Trim())
            .Parameters.AddWithValue("@DateIn", EmployeeDailyTime.DateIn)
            .Parameters.AddWithValue("@DateOut", EmployeeDailyTime.DateOut)
            .Parameters.AddWithValue("@HoursWorked", EmployeeDailyTime.HoursWorked)
            .Parameters.AddWithValue("@Salary", EmployeeDailyTime.Salary)
            .Parameters.AddWithValue("@WorkDate", EmployeeDailyTime.WorkDate)
            .Parameters.AddWithValue("@DeductionTime", EmployeeDailyTime.DeductionTime)
            .Parameters.AddWithValue("@OverTimePolicy", EmployeeDailyTime.OvertimePolicy)
            .Parameters.AddWithValue("@DailyRegularTime", EmployeeDailyTime.DailyRegularTime)
            .Parameters.AddWithValue("@OverTimeFactor", EmployeeDailyTime.OverTimeFactor)
        End With

        ' The connection is opened before the Try block, so an open failure leaves this method as
        ' an exception instead of returning False.
        SqlCn.Open()
        SqlCmd.Connection = SqlCn

        Try
            SqlCmd.ExecuteNonQuery()
            SaveEmployeeDailyTimes = True
        Catch ex As Exception
            SaveEmployeeDailyTimes = False
        Finally
            ' Close and Dispose run on both success and failure, so the connection is released in
            ' either case.
            SqlCn.Close()
            SqlCmd.Dispose()
            SqlCn.Dispose()
        End Try
    End Function
#End Region
End Class
