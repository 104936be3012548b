' Writes shipment lines to FoxPro free-table DBF files and reads such files back into the shipment
' data. The export overloads read the JalreRia file settings, name and place the file, write it
' through FoxproTools, then take the new Exported value from SetOrderShipmentExportedDate, store
' it on the ThinOrderShipment and log old and new values with SaveEntityActivityLog.
' GetJalreRiaOrderShipmentFileLines prepares rows for a file: GetOrderByFullesDt moves rows, split
' where needed, from a working table into a result table until their equ_full values make whole
' units, and fails if any row is left. ReadAWBNumbers goes the other way, matching DBF rows to
' shipment lines and saving their AWB numbers.
Imports JalriNo.Tools.Data
Imports System.IO
Imports System.Text
Imports System.Data.OleDb
Imports JalriNo.BusinessEntities
Imports JalriNo.General.BusinessEntities
Imports JalriNo.General.DataAccess
Imports JalriNo.DataAccess
Imports JalriNo.DataAccess.Datasets

''' <summary>
''' Methods that read the JalreRia settings first assign DataManagerSettings.ConnString, which is
''' set on the type rather than on an instance, so the last assignment from any instance is the one
''' in effect. Apart from CreatedBy this class keeps no state of its own between calls, so each
''' public method can be called without a set order.
''' </summary>
Public Class JalreRiaShipmentsExternalInterface
    Inherits Common
    Implements IJalreRiaShipmentsExternalInterface

    ''' <summary>
    ''' Backing field for CreatedBy; being Protected, a derived class can set it directly.
    ''' </summary>
    Protected _CreatedBy As String
    ''' <summary>
    ''' SaveEntityActivityLog records the inherited _UserFullName, not this property, so changing
    ''' CreatedBy after construction does not change the user written to the activity log.
    ''' </summary>
    Public Property CreatedBy() As String
        Get
            Return _CreatedBy
        End Get
        Set(ByVal value As String)
            _CreatedBy = value
        End Set
    End Property

    ''' <summary>
    ''' UserFullName goes both to Common and to CreatedBy; the methods below use the inherited
    ''' _JalriNoConnString for every data manager they create.
    ''' </summary>
    Public Sub New(ByVal UserFullName As String, ByVal JalriNoConnString As String)

        MyBase.New(UserFullName, JalriNoConnString)
        CreatedBy = UserFullName

    End Sub

    ''' <summary>
    ''' Exports the lines of one shipment that are not yet fully covered by file lines, as computed
    ''' by GetJalreRiaOrderShipmentLines, to the folder and name pattern held in the settings. The
    ''' name comes from GetFileName, which reads OrderShipment.Exported before this method raises
    ''' it, so the file name carries the pre-export value. The caller's ThinOrderShipment is
    ''' returned with Exported replaced by the value the database returns.
    ''' </summary>
    Public Overloads Function ExportOrderShipmentLines(ByVal OrderShipment As  _
        ThinOrderShipment) As ThinOrderShipment _
        Implements IJalreRiaShipmentsExternalInterface.ExportOrderShipmentLines

        ' Needed only for SetOrderShipmentExportedDate, once the file exists.
        Dim dbManagerShipping As New DBManagerShipping(_JalriNoConnString)
        Dim dataManagerShipping As New DataManagerShipping(_JalriNoConnString)

        ' ConnString is set on DataManagerSettings itself and must be set before
        ' GetJalreRiaSettings is called.
        DataManagerSettings.ConnString = _JalriNoConnString
        Dim drSettings As DataRow
        ' Can be Nothing: GetJalreRiaOrderShipmentLines returns Nothing when no line is left after
        ' subtracting the boxes already in files, and that value is handed to
        ' CreateFoxproDBFreeTable unchanged.
        Dim dtJalreRiaOrderShipmentLines As DataTable
        Dim OrderShipmentFileName As String
        Dim OrderShipmentFilePath As String
        Dim OrderShipmentFileStandardName As String
        Dim objFoxpro As New FoxproTools

        'get jalreria order shipment lines
        dtJalreRiaOrderShipmentLines = GetJalreRiaOrderShipmentLines(OrderShipment.Id)

        'get settings
        drSettings = DataManagerSettings.GetJalreRiaSettings()

        ' Either setting being DBNull stops the export before any file or database change. Or
        ' evaluates both lookups, so both column names must exist in the settings row or the
        ' indexer throws first. An empty string is not DBNull and passes this check.
        If (drSettings("OrderShipmentFilePath") Is DBNull.Value Or _
            drSettings("OrderShipmentFileStandardName") Is DBNull.Value) Then

            Throw New Exception("File specifications have not been established yet")

        End If

        ' The folder is taken exactly as stored; this overload neither creates it nor removes an
        ' older file, unlike the two overloads below.
        OrderShipmentFilePath = drSettings("OrderShipmentFilePath").ToString()
        OrderShipmentFileStandardName = drSettings("OrderShipmentFileStandardName").ToString()
        ' Placeholders in the stored name are filled from OrderShipment; GetFileName shows a
        ' worked example.
        OrderShipmentFileName = GetFileName(OrderShipmentFileStandardName, OrderShipment)

        ' The file is written before Exported changes, so a failure inside CreateFoxproDBFreeTable
        ' leaves the database and OrderShipment as they were. A failure after the file exists, in
        ' SetOrderShipmentExportedDate or in the activity log, leaves the written file in place.
        Try

            'create foxpro file
            FoxproTools.CreateFoxproDBFreeTable(dtJalreRiaOrderShipmentLines, _
                OrderShipmentFilePath, OrderShipmentFileName, Nothing)

            'save exported date's info
            Dim NewExportedVersion As Integer
            Dim OldExportedVersion As Integer
            ' Returns the Exported value the database now holds for this shipment; reaching this
            ' line means the file call returned without an exception.
            NewExportedVersion = dbManagerShipping.SetOrderShipmentExportedDate(OrderShipment.Id)
            ' The previous value is captured before the object is overwritten so the activity log
            ' can record both old and new.
            OldExportedVersion = OrderShipment.Exported
            OrderShipment.Exported = NewExportedVersion

            ' saving the activity logs
            SaveEntityActivityLog(OrderShipment.Id, OldExportedVersion, NewExportedVersion)

        Catch ex As Exception
            Throw ex
        End Try

        ' The caller's own instance comes back already changed, so any other reference to it sees
        ' the new Exported value even if the return value is ignored.
        Return OrderShipment

    End Function

    ''' <summary>
    ''' The caller supplies the rows and the company name, and with IsAzureEnvironment also the
    ''' target folder. The method creates the folder when missing, removes an older file of the same
    ''' final name, writes the DBF, reports the final name through finalFileName, then updates
    ''' Exported and the activity log as the first overload does. finalFileName is assigned before
    ''' anything is written, so a caller catching an exception still sees the name that was
    ''' attempted.
    ''' </summary>
    Public Overloads Function ExportOrderShipmentLines(ByVal OrderShipment As ThinOrderShipment, ByVal dt As DataTable, ByVal CompanyName As String, ByVal path As String, ByRef finalFileName As String, ByVal IsAzureEnvironment As Boolean) As ThinOrderShipment

        Dim dbManagerShipping As New DBManagerShipping(_JalriNoConnString)
        Dim dataManagerShipping As New DataManagerShipping(_JalriNoConnString)
        DataManagerSettings.ConnString = _JalriNoConnString

        Dim drSettings As DataRow
        Dim OrderShipmentFileName As String
        Dim OrderShipmentFilePath As String
        Dim OrderShipmentFileStandardName As String
        Dim objFoxpro As New FoxproTools

        'get settings
        drSettings = DataManagerSettings.GetJalreRiaSettings()

        ' Both settings must be present even when IsAzureEnvironment is True and the stored folder
        ' is not used.
        If (drSettings("OrderShipmentFilePath") Is DBNull.Value Or _
            drSettings("OrderShipmentFileStandardName") Is DBNull.Value) Then

            Throw New Exception("File specifications have not been established yet")

        End If

        OrderShipmentFileStandardName = drSettings("OrderShipmentFileStandardName").ToString()

        Dim FechaArchivo As String
        FechaArchivo = OrderShipment.ShipmentDate
        Dim fechaArray() As String = FechaArchivo.Split("/")
        Dim fechaEntrega As Date
        ' Only the date part of ShipmentDate is used. year and month hold the plain numbers as
        ' text, so month 3 becomes "3"; day is padded by Format with "#00", so day 5 becomes "05".
        fechaEntrega = OrderShipment.ShipmentDate.Date
        Dim year, month, day As String
        year = fechaEntrega.Year
        month = fechaEntrega.Month
        day = Format(fechaEntrega.Day, "#00")

        ' With IsAzureEnvironment False the folder is built under the stored
        ' OrderShipmentFilePath; with True the caller's path is used exactly as given and gets no
        ' date or shipment levels.
        If IsAzureEnvironment = False Then
            OrderShipmentFilePath = drSettings("OrderShipmentFilePath").ToString()
            ' Two levels are appended: the trimmed CompanyName followed by the four-digit year,
            ' two-digit month and day, then the trimmed shipment Name. For company "AB", Name "X1"
            ' and day 5 of month 3, the tail is \AB plus the year and 0305, then \X1.
            OrderShipmentFilePath = OrderShipmentFilePath & "\" & CompanyName.Trim & fechaEntrega.Year.ToString & Format(fechaEntrega.Month, "#00") & day & "\" & OrderShipment.Name.Trim
        Else
            OrderShipmentFilePath = path
        End If

        ' Remove(0, 3) drops the first three characters of the four-digit year, keeping only its
        ' last digit; for a year ending in 7, year becomes "7".
        year = year.Remove(0, 3)
        ' With company "AB", a year ending in 7, month 3, day 5 and Name "X1", this gives
        ' AB70305d_TOX1.dbf. Name is not trimmed here, unlike in the folder path, so trailing
        ' spaces of the name reach the file name.
        OrderShipmentFileName = CompanyName.Trim & year & Format(CInt(month), "#00") & Format(CInt(day), "#00") & "d_TO" & OrderShipment.Name & ".dbf"

        Dim FileNameStandar As String
        ' The same parts with "d.TO" and no extension give AB70305d.TOX1 for that example; this is
        ' the name deleted beforehand and passed to CreateFoxproDBFreeTable as its fourth
        ' argument.
        FileNameStandar = CompanyName.Trim & year & Format(CInt(month), "#00") & Format(CInt(day), "#00") & "d.TO" & OrderShipment.Name
        ' Passed back through the ByRef parameter so the caller learns the name of the file on
        ' disk.
        finalFileName = FileNameStandar

        ' Directory.CreateDirectory also creates any missing parent folders, so a new date folder
        ' and shipment folder need no separate step.
        If (Not Directory.Exists(OrderShipmentFilePath)) Then
            Directory.CreateDirectory(OrderShipmentFilePath)
        End If

        ' Only a file under the final name is removed; a leftover file under the .dbf name built
        ' above is not touched here.
        If System.IO.File.Exists(OrderShipmentFilePath + "\" + FileNameStandar) Then
            System.IO.File.Delete(OrderShipmentFilePath + "\" + FileNameStandar)
        End If

        Try

            'create foxpro file
            FoxproTools.CreateFoxproDBFreeTable(dt, OrderShipmentFilePath, OrderShipmentFileName, FileNameStandar)


            'save exported date's info
            Dim NewExportedVersion As Integer
            Dim OldExportedVersion As Integer
            ' As in the first overload, Exported changes only after the file call has returned
            ' without an exception.
            NewExportedVersion = dbManagerShipping.SetOrderShipmentExportedDate(OrderShipment.Id)
            OldExportedVersion = OrderShipment.Exported
            OrderShipment.Exported = NewExportedVersion

            ' saving the activity logs
            SaveEntityActivityLog(OrderShipment.Id, OldExportedVersion, NewExportedVersion)

        Catch ex As Exception
            Throw ex
        End Try

        Return OrderShipment

    End Function

    ''' <summary>
    ''' Same as the previous overload except that PartialFileName, not the shipment Name, follows
    ''' "d_TO" and "d.TO" in both file names, so one shipment can be written as several files. The
    ''' folder is still named from OrderShipment.Name, so all parts of a shipment land in the same
    ''' folder.
    ''' </summary>
    Public Overloads Function ExportOrderShipmentLines(ByVal OrderShipment As ThinOrderShipment, ByVal dt As DataTable, ByVal SequenceNumber As Integer, ByVal PartialFileName As String, ByVal CompanyName As String, ByVal path As String, ByRef finalFileName As String, ByVal IsAzureEnvironment As Boolean) As ThinOrderShipment

        Dim dbManagerShipping As New DBManagerShipping(_JalriNoConnString)
        Dim dataManagerShipping As New DataManagerShipping(_JalriNoConnString)
        DataManagerSettings.ConnString = _JalriNoConnString

        Dim drSettings As DataRow
        Dim OrderShipmentFileName As String
        Dim OrderShipmentFilePath As String
        Dim OrderShipmentFileStandardName As String
        Dim objFoxpro As New FoxproTools

        'get settings
        drSettings = DataManagerSettings.GetJalreRiaSettings()

        If (drSettings("OrderShipmentFilePath") Is DBNull.Value Or _
            drSettings("OrderShipmentFileStandardName") Is DBNull.Value) Then

            Throw New Exception("File specifications have not been established yet")

        End If

        OrderShipmentFileStandardName = drSettings("OrderShipmentFileStandardName").ToString()

        Dim FechaArchivo As String
        FechaArchivo = OrderShipment.ShipmentDate
        Dim fechaArray() As String = FechaArchivo.Split("/")
        Dim fechaEntrega As Date
        fechaEntrega = OrderShipment.ShipmentDate.Date
        Dim year, month, day As String
        year = fechaEntrega.Year
        month = fechaEntrega.Month
        day = Format(fechaEntrega.Day, "#00")

        ' Folder choice as in the previous overload; its last level stays the shipment Name, not
        ' PartialFileName.
        If IsAzureEnvironment = False Then
            OrderShipmentFilePath = drSettings("OrderShipmentFilePath").ToString()
            OrderShipmentFilePath = OrderShipmentFilePath & "\" & CompanyName.Trim & fechaEntrega.Year.ToString & Format(fechaEntrega.Month, "#00") & day & "\" & OrderShipment.Name.Trim
        Else
            OrderShipmentFilePath = path
        End If

        year = year.Remove(0, 3)
        ' A Nothing PartialFileName throws NullReferenceException here at ToString, before any
        ' folder or file is touched.
        OrderShipmentFileName = CompanyName.Trim & year & Format(CInt(month), "#00") & Format(CInt(day), "#00") & "d_TO" & PartialFileName.ToString & ".dbf"

        Dim FileNameStandar As String
        ' For PartialFileName "P1" and the date of the earlier example this gives AB70305d.TOP1,
        ' the name returned in finalFileName.
        FileNameStandar = CompanyName.Trim & year & Format(CInt(month), "#00") & Format(CInt(day), "#00") & "d.TO" & PartialFileName.ToString
        finalFileName = FileNameStandar

        If (Not Directory.Exists(OrderShipmentFilePath)) Then
            Directory.CreateDirectory(OrderShipmentFilePath)
        End If

        ' Same rule as the previous overload: only a file under the final name is deleted.
        If System.IO.File.Exists(OrderShipmentFilePath + "\" + FileNameStandar) Then
            System.IO.File.Delete(OrderShipmentFilePath + "\" + FileNameStandar)
        End If

        Try

            'create foxpro file
            FoxproTools.CreateFoxproDBFreeTable(dt, OrderShipmentFilePath, OrderShipmentFileName, FileNameStandar)


            'save exported date's info
            Dim NewExportedVersion As Integer
            Dim OldExportedVersion As Integer
            ' Every call raises Exported again, so a shipment written in N parts through this
            ' overload gets N increments and N activity-log entries.
            NewExportedVersion = dbManagerShipping.SetOrderShipmentExportedDate(OrderShipment.Id)
            OldExportedVersion = OrderShipment.Exported
            OrderShipment.Exported = NewExportedVersion

            ' saving the activity logs
            SaveEntityActivityLog(OrderShipment.Id, OldExportedVersion, NewExportedVersion)

        Catch ex As Exception
            Throw ex
        End Try

        Return OrderShipment

    End Function

    ''' <summary>
    ''' Builds the DBF for one shipment file from a DataTable passed as XML, shifts its date columns
    ''' by the local UTC offset, and returns the file's bytes. The temporary file and folder are
    ''' removed before the method returns. Each step is written to the Windows event log under the
    ''' JalriNoEvents source.
    ''' </summary>
    Public Function GetOrderShipmentLinesFile(ByVal OrderShipment As _
        ThinOrderShipment, ByVal dtXml As String, ByVal PartialFileName As String, ByVal CompanyName As String) As Byte()

        Dim dbManagerShipping As New DBManagerShipping(_JalriNoConnString)
        Dim dataManagerShipping As New DataManagerShipping(_JalriNoConnString)
        DataManagerSettings.ConnString = _JalriNoConnString

        ' Filled from the caller's XML, not from the database; its columns are whatever that XML
        ' describes, and every date column shifted below must exist in it.
        Dim dtJalreRiaOrderShipmentLines As New DataTable

        Dim br As BinaryReader
        Dim fs As FileStream
        Dim objFoxpro As New FoxproTools

        ' The offset is taken once, for the current moment, and applied to every row whatever
        ' dates the rows hold.
        Dim currentTimeZone As System.TimeZone = System.TimeZone.CurrentTimeZone
        Dim currentOffset As TimeSpan = currentTimeZone.GetUtcOffset(DateTime.Now)

        ' CreateEventSource registers the source under a log named Information the first time;
        ' later calls find it and skip this. This runs before the Try below, so a failure here is
        ' not written to the event log.
        If Not System.Diagnostics.EventLog.SourceExists("JalriNoEvents") Then

            System.Diagnostics.EventLog.CreateEventSource("JalriNoEvents", "Information")

        End If

        ' Each step below writes an entry, so the log shows how far a failed call got; entries
        ' written without a type are Information entries.
        Dim objEvent As New System.Diagnostics.EventLog()
        objEvent.Source = "JalriNoEvents"
        objEvent.WriteEntry("llego hasta el primer try", EventLogEntryType.Information)

        Dim offset As Integer
        Dim sw As StreamWriter = Nothing
        ' Holds the UTF-8 bytes of dtXml for ReadXml; it is closed on the success path after the
        ' file bytes are read.
        Dim ms As MemoryStream

        Try

            ' Read inside the Try so a failure here is logged; the settings are checked only after
            ' the rows have been shifted.
            Dim drSettings As DataRow = DataManagerSettings.GetJalreRiaSettings()
            Dim OrderShipmentFileStandardName As String

            ' The XML is read back from its UTF-8 bytes.
            ms = New MemoryStream(Encoding.UTF8.GetBytes(dtXml))
            ' ReadXml takes column types from a schema in the XML when one is present; otherwise
            ' the columns hold text. The shifting below goes through ToString and DateTime.Parse,
            ' so it handles either.
            dtJalreRiaOrderShipmentLines.ReadXml(ms)

            ' Only the whole hours of the offset are kept and the sign is dropped, so rows move
            ' forward by the same amount east or west of UTC: -05:00 gives 5, and +05:30 also
            ' gives 5.
            If (currentOffset.Hours < 0) Then
                offset = (currentOffset.Hours * -1)
            Else
                offset = currentOffset.Hours
            End If

            ' One hour more is added while daylight saving is in effect at the moment of the call;
            ' an offset whose Hours is 4 during daylight saving yields 5.
            If (currentTimeZone.IsDaylightSavingTime(DateTime.Now)) Then
                offset = offset + 1
            End If


            ' Reading Rows(0) needs at least one row; with an empty table the indexer throws,
            ' which the outer Catch logs and rethrows.
            objEvent.WriteEntry("Antes de aplicar Info Dt Row 0 fechavue:" & dtJalreRiaOrderShipmentLines.Rows(0)("fechavue").ToString() + " - currentOffset:" & offset.ToString())
            ' Fifteen date columns are shifted in place. DateTime.Parse uses the current culture,
            ' and a DBNull value turns into an empty string that Parse rejects, so one blank date
            ' in any row stops the whole file.
            For i As Integer = 0 To dtJalreRiaOrderShipmentLines.Rows.Count - 1

                ' Example: a fechavue of 08:00 with an offset of 5 is stored as 13:00 the same
                ' day; a shift past midnight moves the date on by one day.
                dtJalreRiaOrderShipmentLines.Rows(i)("fechavue") = DateTime.Parse(dtJalreRiaOrderShipmentLines.Rows(i)("fechavue").ToString()).AddHours(offset)
                dtJalreRiaOrderShipmentLines.Rows(i)("fecha") = DateTime.Parse(dtJalreRiaOrderShipmentLines.Rows(i)("fecha").ToString()).AddHours(offset)
                dtJalreRiaOrderShipmentLines.Rows(i)("fechaini") = DateTime.Parse(dtJalreRiaOrderShipmentLines.Rows(i)("fechaini").ToString()).AddHours(offset)
                dtJalreRiaOrderShipmentLines.Rows(i)("created") = DateTime.Parse(dtJalreRiaOrderShipmentLines.Rows(i)("created").ToString()).AddHours(offset)
                dtJalreRiaOrderShipmentLines.Rows(i)("fechamodi") = DateTime.Parse(dtJalreRiaOrderShipmentLines.Rows(i)("fechamodi").ToString()).AddHours(offset)
                dtJalreRiaOrderShipmentLines.Rows(i)("modificate") = DateTime.Parse(dtJalreRiaOrderShipmentLines.Rows(i)("modificate").ToString()).AddHours(offset)
                dtJalreRiaOrderShipmentLines.Rows(i)("duedate") = DateTime.Parse(dtJalreRiaOrderShipmentLines.Rows(i)("duedate").ToString()).AddHours(offset)
                dtJalreRiaOrderShipmentLines.Rows(i)("fechafin") = DateTime.Parse(dtJalreRiaOrderShipmentLines.Rows(i)("fechafin").ToString()).AddHours(offset)
                dtJalreRiaOrderShipmentLines.Rows(i)("fechaso") = DateTime.Parse(dtJalreRiaOrderShipmentLines.Rows(i)("fechaso").ToString()).AddHours(offset)
                dtJalreRiaOrderShipmentLines.Rows(i)("fechadesp") = DateTime.Parse(dtJalreRiaOrderShipmentLines.Rows(i)("fechadesp").ToString()).AddHours(offset)
                dtJalreRiaOrderShipmentLines.Rows(i)("fechares") = DateTime.Parse(dtJalreRiaOrderShipmentLines.Rows(i)("fechares").ToString()).AddHours(offset)
                dtJalreRiaOrderShipmentLines.Rows(i)("cambios") = DateTime.Parse(dtJalreRiaOrderShipmentLines.Rows(i)("cambios").ToString()).AddHours(offset)
                dtJalreRiaOrderShipmentLines.Rows(i)("fechapli") = DateTime.Parse(dtJalreRiaOrderShipmentLines.Rows(i)("fechapli").ToString()).AddHours(offset)
                dtJalreRiaOrderShipmentLines.Rows(i)("fechacpol") = DateTime.Parse(dtJalreRiaOrderShipmentLines.Rows(i)("fechacpol").ToString()).AddHours(offset)
                dtJalreRiaOrderShipmentLines.Rows(i)("fechaver") = DateTime.Parse(dtJalreRiaOrderShipmentLines.Rows(i)("fechaver").ToString()).AddHours(offset)

            Next
            objEvent.WriteEntry("Despues de aplicar Info Dt Row 0 fechavue:" & dtJalreRiaOrderShipmentLines.Rows(0)("fechavue").ToString() + " - currentOffset:" & offset.ToString())

            ' The stored folder is not used by this method, which writes into its own temporary
            ' folder, yet the check still requires both settings.
            If (drSettings("OrderShipmentFilePath") Is DBNull.Value Or _
                drSettings("OrderShipmentFileStandardName") Is DBNull.Value) Then

                Throw New Exception("File specifications have not been established yet")

            End If

            OrderShipmentFileStandardName = drSettings("OrderShipmentFileStandardName").ToString()

            Dim FechaArchivo As String
            FechaArchivo = OrderShipment.ShipmentDate
            Dim fechaArray() As String = FechaArchivo.Split("/")
            Dim fechaEntrega As Date
            ' Names are built with the same formulas as the third ExportOrderShipmentLines
            ' overload, so the returned bytes carry the final name that overload would give for
            ' the same PartialFileName.
            fechaEntrega = OrderShipment.ShipmentDate.Date
            Dim year, month, day, fileNameAssigned As String
            year = fechaEntrega.Year
            month = fechaEntrega.Month
            day = Format(fechaEntrega.Day, "#00")

            year = year.Remove(0, 3)
            fileNameAssigned = CompanyName.Trim & year & Format(CInt(month), "#00") & Format(CInt(day), "#00") & "d_TO" & PartialFileName.ToString & ".dbf"

            Dim FileNameStandar As String
            FileNameStandar = CompanyName.Trim & year & Format(CInt(month), "#00") & Format(CInt(day), "#00") & "d.TO" & PartialFileName.ToString
            Dim FilePathAzure As String
            ' A fixed prefix on drive C is joined with no separator to the untrimmed CompanyName
            ' and the final file name, plus a trailing backslash, so each company and file gets
            ' its own folder. Paths below add another backslash after it, and Windows accepts the
            ' doubled separator.
            FilePathAzure = "C:\GalviNor\TempFilesDBF" & CompanyName & FileNameStandar & "\"
            objEvent.WriteEntry("va crear el directorio " & FilePathAzure, EventLogEntryType.Information)
            ' A failure to create the folder is logged with its path and rethrown; the outer Catch
            ' then logs the message a second time.
            If (Not Directory.Exists(FilePathAzure)) Then
                Try
                    Directory.CreateDirectory(FilePathAzure)

                Catch ex As Exception

                    objEvent.WriteEntry(ex.Message & "create" & FilePathAzure, EventLogEntryType.Error)
                    Throw ex
                End Try

            End If
            objEvent.WriteEntry("va eliminar el archivo  " & FilePathAzure & "\" & FileNameStandar, EventLogEntryType.Information)
            ' A file left under the final name by an earlier call that failed before its cleanup
            ' is removed first; a delete failure is logged and rethrown.
            If System.IO.File.Exists(FilePathAzure + "\" + FileNameStandar) Then
                Try

                    System.IO.File.Delete(FilePathAzure + "\" + FileNameStandar)
                    objEvent.WriteEntry(" eliminado  el archivo " & FilePathAzure & "\" & FileNameStandar, EventLogEntryType.Information)
                Catch ex As Exception

                    objEvent.WriteEntry(ex.Message & "delete" & FilePathAzure & "\" & FileNameStandar, EventLogEntryType.Error)
                    Throw ex
                End Try


            End If
            objEvent.WriteEntry("va crear el archivo  " & FilePathAzure & "\" & FileNameStandar, EventLogEntryType.Information)
            ' The read just below opens the final name, so after this call the data must sit in a
            ' file called FileNameStandar inside FilePathAzure.
            FoxproTools.CreateFoxproDBFreeTable(dtJalreRiaOrderShipmentLines, FilePathAzure, fileNameAssigned, FileNameStandar)

            ' Opened read-only; the whole file is read in a single call below.
            fs = New FileStream(FilePathAzure & "\" & FileNameStandar, FileMode.Open, FileAccess.Read)

            br = New BinaryReader(fs)

            ' Assigning to the function name sets the return value while the cleanup below still
            ' runs. fs.Length is a Long and ReadBytes takes an Integer count, so a file longer
            ' than Integer.MaxValue bytes overflows the conversion.
            GetOrderShipmentLinesFile = br.ReadBytes(Int64.Parse(fs.Length))

            fs.Flush()

            ' The reader, file stream and memory stream are closed only on this path; the file
            ' must be closed before it can be deleted below.
            br.Close()
            ms.Flush()
            fs.Close()
            ms.Close()
            objEvent.WriteEntry("Se creo el archivo " & FileNameStandar, EventLogEntryType.Information)

            Try

                ' The temporary file is removed once its bytes are in memory; a failure is logged
                ' and rethrown, so the caller gets no bytes in that case.
                System.IO.File.Delete(FilePathAzure + "\" + FileNameStandar)

            Catch ex As Exception

                objEvent.WriteEntry(ex.Message & "delete" & FilePathAzure & "\" & FileNameStandar, EventLogEntryType.Error)
                Throw ex
            End Try


            Try

                ' Directory.Delete without the recursive flag only removes an empty folder, so
                ' this succeeds only if the final-name file was the last file in it; otherwise the
                ' error is logged and rethrown and the bytes are not returned.
                Directory.Delete(FilePathAzure)

            Catch ex As Exception

                objEvent.WriteEntry(ex.Message & "delete  " & FilePathAzure, EventLogEntryType.Error)
                Throw ex
            End Try


        Catch ex As Exception
            ' Every failure inside the Try, including those already logged by the inner handlers,
            ' is logged here by its message and rethrown.
            objEvent.WriteEntry(ex.Message, EventLogEntryType.Error)
            Throw ex
        Finally
            ' Runs on success and failure alike and closes only the event log.
            objEvent.WriteEntry("llego a cerrar los stream", EventLogEntryType.Information)

            objEvent.Close()

        End Try

    End Function

    ''' <summary>
    ''' &lt;ShipmentName&gt; gets the Name with dots turned into hyphens and spaces into
    ''' underscores; &lt;ShipmentNumber&gt; the Id padded to at least six digits;
    ''' &lt;ShipmentDate&gt; the date as yyyyMMdd; &lt;Exported&gt; the current Exported value. Any
    ''' angle bracket left afterwards, from an unknown placeholder or a literal one, becomes a
    ''' hyphen.
    ''' </summary>
    Private Function GetFileName(ByVal FileNameStandard As String, ByVal OrderShipment As ThinOrderShipment) As String

        Dim FileName As String

        FileName = FileNameStandard
        ' Example: Name "A.B 1" becomes A-B_1.
        FileName = FileName.Replace("<ShipmentName>", OrderShipment.Name.Replace(".", "-").Replace(" ", "_"))
        ' Format "#000000" pads Id 42 to 000042; an Id of seven or more digits is written in full,
        ' not cut.
        FileName = FileName.Replace("<ShipmentNumber>", OrderShipment.Id.ToString("#000000"))
        FileName = FileName.Replace("<ShipmentDate>", OrderShipment.ShipmentDate.ToString("yyyyMMdd"))
        ' This is the value from before the export, because the first ExportOrderShipmentLines
        ' overload calls GetFileName before raising Exported; an Exported of 2 puts 2 into the
        ' name even though the shipment ends with the next value.
        FileName = FileName.Replace("<Exported>", OrderShipment.Exported.ToString())
        ' Example: a standard name S_<ShipmentName>_<Other> with Name "A.B 1" becomes
        ' S_A-B_1_-Other-.
        FileName = FileName.Replace("<", "-").Replace(">", "-")

        Return FileName

    End Function

    ''' <summary>
    ''' Records one change of the Exported field of a tblOrderShipments row, with the acting user
    ''' and the old and new values as text, through DBManagerGeneral.SaveEntityActivityLog. Every
    ''' ExportOrderShipmentLines overload calls it after the new value is known; being Public, other
    ''' callers can log the same kind of change.
    ''' </summary>
    Public Sub SaveEntityActivityLog(ByVal OrderShipmentId As Integer, _
        ByVal OldExportedVersion As Integer, ByVal NewExportedVersion As Integer)

        Dim dbManagerGeneral As New DBManagerGeneral(_JalriNoConnString)
        Dim lstEntityActivities As New List(Of EntityActivityLog)
        Dim objEntityActivity As EntityActivityLog

        objEntityActivity = New EntityActivityLog
        ' UniqueID ties the entry to the shipment row in the table named by TableName.
        objEntityActivity.UniqueID = OrderShipmentId
        objEntityActivity.TableName = "tblOrderShipments"
        objEntityActivity.User = _UserFullName
        ' Action and field name are fixed, so entries written here differ only in shipment, user
        ' and the two values.
        objEntityActivity.Action = JalriNo.Common.BusinessEntities.DatabaseAction.UpdateBatchLog
        objEntityActivity.FieldName = "Exported"
        objEntityActivity.OldValue = OldExportedVersion.ToString()
        objEntityActivity.NewValue = NewExportedVersion.ToString()

        lstEntityActivities.Add(objEntityActivity)
        ' The list form is what DBManagerGeneral.SaveEntityActivityLog takes; here it always holds
        ' exactly one entry.
        dbManagerGeneral.SaveEntityActivityLog(lstEntityActivities)

    End Sub

    ''' <summary>
    ''' Reads a DBF at Path and FileName, turns its rows into shipment-line ids with AWB numbers,
    ''' and saves them through DataManagerShipping.SaveAWBNumbers.
    ''' GetOrderShipmentLinesAndAWBNumbers always returns a table and silently drops rows with no
    ''' matching shipment line, so a file that matches nothing reaches SaveAWBNumbers as a table
    ''' with no rows.
    ''' </summary>
    Sub ReadAWBNumbers(ByVal Path As String, ByVal FileName As String) _
        Implements IJalreRiaShipmentsExternalInterface.ReadAWBNumbers

        Dim dataManagerShipping As New DataManagerShipping(_JalriNoConnString)
        Dim objFoxpro As New FoxproTools
        Dim dtFileData As DataTable
        Dim dtOrderShipmentLines As DataTable

        ' Read errors from FoxproTools occur outside the Try and go straight to the caller.
        dtFileData = FoxproTools.GetFoxproDBFreeTable(Path, FileName)
        dtOrderShipmentLines = GetOrderShipmentLinesAndAWBNumbers(dtFileData)

        ' Exceptions from SaveAWBNumbers, and the one thrown for a Nothing table, are passed on
        ' to the caller.
        Try

            If dtOrderShipmentLines IsNot Nothing Then
                dataManagerShipping.SaveAWBNumbers(dtOrderShipmentLines)
            Else
                Throw New Exception("Not Lines to saved")
            End If

        Catch ex As Exception
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Returns the DBF at Path and FileName as FoxproTools reads it, without matching or changing
    ''' any row; read errors are rethrown to the caller.
    ''' </summary>
    Public Function GetRealFileSerialsNumbers(ByVal Path As String, ByVal FileName As String) As DataTable

        Dim dataManagerShipping As New DataManagerShipping(_JalriNoConnString)
        Dim dbManagerShipping As New DBManagerShipping(_JalriNoConnString)
        Dim objFoxPro As New FoxproTools
        Dim dtFoxpro As DataTable

        Try
            dtFoxpro = FoxproTools.GetFoxproDBFreeTable(Path, FileName)
        Catch ex As Exception
            Throw ex
        End Try

        Return dtFoxpro

    End Function

    ''' <summary>
    ''' Takes the raw bytes of a DBF, writes them to a temporary file, reads that file back as a
    ''' table through FoxproTools, and returns the table as XML with its schema. The temporary file
    ''' and folder are removed on every exit, success or failure, and each step is written to the
    ''' event log.
    ''' </summary>
    Public Function GetDataTableFromDBFFreeTableIsOnlyForAzure(ByVal fileConvertToBytes() As Byte, ByVal FileName As String, ByVal tempPath As String) As String
        ' Created before the Try so both the Catch and the Finally block can close it.
        Dim sw As New StringWriter()
        ' Starts as Nothing; if the failure comes before the file is opened, fs.Close throws
        ' inside the cleanup's own Try and that error is only logged.
        Dim fs As FileStream = Nothing
        Dim dt As DataTable
        Dim result As String = ""
        Dim path As String
        Dim finalFileName As String = ""

        ' Same event source setup as GetOrderShipmentLinesFile, and like there it runs before the
        ' Try, so a failure here is not logged.
        If System.Diagnostics.EventLog.SourceExists("JalriNoEvents") = False Then
            System.Diagnostics.EventLog.CreateEventSource("JalriNoEvents", "Information")
        End If

        Dim objEvent As New System.Diagnostics.EventLog()
        objEvent.Source = "JalriNoEvents"

        ' An empty tempPath selects a fixed folder on drive C. In Visual Basic a Nothing string
        ' compares equal to "", so Nothing selects it too.
        If tempPath <> "" Then
            path = tempPath
        Else
            path = "C:\TempFileToProcess"
        End If

        objEvent.WriteEntry("Carpeta Temporal '" + path.ToString + "' Creada", EventLogEntryType.Information)

        Try
            'validando si exita la carpeta.
            If Directory.Exists(path) = False Then
                Directory.CreateDirectory(path)
            End If
            objEvent.WriteEntry("Carpeta Temporal 'C:\TempFileToProcess' Creada", EventLogEntryType.Information)

            'Cambiando el nombre del archivo
            finalFileName = System.IO.Path.GetFileName(FileName).ToUpper.Replace(".DBF", "").ToLower

            ' The name on disk is the last part of FileName with every ".dbf" in any letter case
            ' removed and the rest lowercased: Ab1.TOP1.DBF becomes ab1.top1. OpenOrCreate keeps
            ' an existing file's length, but the Finally block deletes the file on every exit, so
            ' a leftover exists only if an earlier deletion failed.
            fs = New FileStream(path + "\" + finalFileName, FileMode.OpenOrCreate, FileAccess.ReadWrite)
            objEvent.WriteEntry("Cambio de extensión del archivo.", EventLogEntryType.Information)

            ' All bytes are written and the stream closed before FoxproTools opens the same file
            ' by name.
            fs.Write(fileConvertToBytes, 0, fileConvertToBytes.Length)
            fs.Flush()
            fs.Close()
            objEvent.WriteEntry("Copia los bytes provenientes del archivo al nuevo archivo creado.", EventLogEntryType.Information)

            'Capturando la información del archivo
            dt = FoxproTools.GetFoxproDBFreeTable(path, finalFileName)
            ' The table is named next because DataTable.WriteXml refuses a table without a name;
            ' DtRealShipmentLines then becomes the element name used in the XML text.
            objEvent.WriteEntry("Creacion de FreeTable.", EventLogEntryType.Information)

            'Asignar el nombre de la tabla
            dt.TableName = "DtRealShipmentLines"

            'Deleting the file
            File.Delete(path + "\" + finalFileName)
            ' The file is deleted as soon as the table is in memory; the Finally block tries
            ' again, and File.Delete on a missing file does not throw.
            objEvent.WriteEntry("Archivo eliminado de la carpeta '" + path.ToString + "'.", EventLogEntryType.Information)

            'Convertir a Datatable a XML
            dt.WriteXml(sw, XmlWriteMode.WriteSchema)
            ' WriteSchema puts the column types into the text, so a DataTable.ReadXml on it
            ' restores typed columns rather than text columns.
            result = sw.ToString()

            sw.Flush()

            objEvent.WriteEntry("Archivo XML creado.", EventLogEntryType.Information)

        Catch ex As Exception
            ' On failure the cleanup runs here and again in Finally; each step sits in its own Try
            ' so one failing close or delete does not skip the others, and those errors are only
            ' logged. The original exception is rethrown after the cleanup.
            objEvent.WriteEntry(ex.Message, EventLogEntryType.Error)
            Try
                sw.Close()
                fs.Close()
            Catch ex2 As Exception
                objEvent.WriteEntry(ex2.Message, EventLogEntryType.Error)
            End Try

            Try
                File.Delete(path + "\" + finalFileName)
            Catch ex2 As Exception
                objEvent.WriteEntry(ex2.Message, EventLogEntryType.Error)
            End Try

            ' Also removes a caller-supplied tempPath folder when it is empty; the repeat in
            ' Finally then finds no folder and logs that error.
            Try
                Directory.Delete(path)
            Catch ex2 As Exception
                objEvent.WriteEntry(ex2.Message, EventLogEntryType.Error)
            End Try
            Throw ex
        Finally
            ' Runs on success too, so every successful call ends by deleting the temporary file
            ' and trying to delete the folder; if the folder still holds other files it stays and
            ' the error is logged.
            Try
                sw.Close()
                fs.Close()
            Catch ex2 As Exception
                objEvent.WriteEntry(ex2.Message, EventLogEntryType.Error)
            End Try

            Try
                File.Delete(path + "\" + finalFileName)
            Catch ex2 As Exception
                objEvent.WriteEntry(ex2.Message, EventLogEntryType.Error)
            End Try

            Try
                Directory.Delete(path)
            Catch ex2 As Exception
                objEvent.WriteEntry(ex2.Message, EventLogEntryType.Error)
            End Try

            ' Closed last, after every cleanup entry has been written.
            objEvent.Close()


        End Try

        ' Reached only on success, since the Catch rethrows; result then holds the XML text.
        Return result

    End Function

    ''' <summary>
    ''' Returns the line count FoxproTools reports for the DBF at Path and FileName; errors are
    ''' rethrown to the caller.
    ''' </summary>
    Public Function GetCountLinesFoxproFreeTable(ByVal Path As String, ByVal FileName As String) As Integer
        Dim dataManagerShipping As New DataManagerShipping(_JalriNoConnString)
        Dim dbManagerShipping As New DBManagerShipping(_JalriNoConnString)
        Dim objFoxPro As New FoxproTools
        Dim dSheets As Integer

        Try
            dSheets = FoxproTools.GetCountLinesFoxproDBFreeTable(Path, FileName)
        Catch ex As Exception
            Throw ex
        End Try
        Return dSheets
    End Function

    ''' <summary>
    ''' Builds the table passed to SaveAWBNumbers: each DBF row is matched to one stored shipment
    ''' line by fechavue, vuelo, comercia, sopo and item, and for a match the shipment and line ids,
    ''' the carrier, the serial, the consecutive and both AWB numbers are copied. Rows without a
    ''' matching line are skipped without error, so the result can hold fewer rows than the file, or
    ''' none.
    ''' </summary>
    Private Function GetOrderShipmentLinesAndAWBNumbers(ByVal dtFileData As DataTable) As DataTable

        Dim dataManagerShipping As New DataManagerShipping(_JalriNoConnString)
        Dim dataManagerCarriers As New DataManagerCarriers(_JalriNoConnString)
        Dim drCarrier As DataRow
        Dim drOrderShipmentLine As DataRow
        Dim drOrderShipmentLineResult As DataRow
        Dim dtOrderShipmentLine As DataTable
        Dim itemNumber As Int32

        ' An empty table with the seven output columns, built by
        ' GetOrderShipmentLinesAndAWBNumbersDataTable.
        dtOrderShipmentLine = GetOrderShipmentLinesAndAWBNumbersDataTable()

        For Each drRow As DataRow In dtFileData.Rows

            Try
                ' An item that cannot be converted, such as a blank one, becomes -1 and is still
                ' used in the lookup below.
                itemNumber = CInt(drRow("item"))
            Catch ex As Exception
                itemNumber = -1
            End Try

            ' CDate on fechavue throws for an empty or DBNull value, and that ends the whole read,
            ' unlike the item conversion above. The text fields are trimmed before matching.
            drOrderShipmentLine = dataManagerShipping.GetOrderShipmentLine(CDate(drRow("fechavue")), _
                drRow("vuelo").ToString().Trim(), drRow("comercia").ToString().Trim(), _
                drRow("sopo").ToString().Trim(), itemNumber)

            If drOrderShipmentLine IsNot Nothing Then

                drOrderShipmentLineResult = dtOrderShipmentLine.NewRow
                drOrderShipmentLineResult("OrderShipmentId") = drOrderShipmentLine("OrderShipmentId")
                ' The carrier is looked up by the trimmed airline value; when none is found
                ' CarrierId stays DBNull and the row is still added.
                drCarrier = dataManagerCarriers.GetCarrierByShortName(drRow("airline").ToString().Trim)
                If drCarrier IsNot Nothing Then
                    drOrderShipmentLineResult("CarrierId") = drCarrier("CarrierId")
                End If
                drOrderShipmentLineResult("OrderShipmentLineId") = drOrderShipmentLine("OrderShipmentLineId")
                Try
                    ' CInt rounds a fractional serialcaj to the nearest integer, halves to even,
                    ' and the result is stored in the text column SerialNumber; a value CInt
                    ' cannot convert leaves SerialNumber DBNull.
                    If Not drRow("serialcaj") Is DBNull.Value Then
                        drOrderShipmentLineResult("SerialNumber") = CInt(drRow("serialcaj"))
                    End If
                Catch ex As Exception
                    drOrderShipmentLineResult("SerialNumber") = DBNull.Value
                End Try

                drOrderShipmentLineResult("Consecutive") = drRow("consecu").ToString().Trim()
                drOrderShipmentLineResult("HomeAWBNumber") = drRow("guia").ToString().Trim()
                drOrderShipmentLineResult("MasterAWBNumber") = drRow("guiam").ToString().Trim()
                dtOrderShipmentLine.Rows.Add(drOrderShipmentLineResult)
            End If

        Next

        Return dtOrderShipmentLine

    End Function

    ''' <summary>
    ''' Defines what SaveAWBNumbers receives: the three ids are Int32 and the serial, consecutive
    ''' and AWB fields are text.
    ''' </summary>
    Private Function GetOrderShipmentLinesAndAWBNumbersDataTable() As DataTable

        Dim dtOrderShipmentLine As DataTable
        dtOrderShipmentLine = New DataTable
        dtOrderShipmentLine.Columns.Add("OrderShipmentId", Type.GetType("System.Int32"))
        dtOrderShipmentLine.Columns.Add("CarrierId", Type.GetType("System.Int32"))
        dtOrderShipmentLine.Columns.Add("OrderShipmentLineId", Type.GetType("System.Int32"))
        dtOrderShipmentLine.Columns.Add("SerialNumber", Type.GetType("System.String"))
        dtOrderShipmentLine.Columns.Add("Consecutive", Type.GetType("System.String"))
        dtOrderShipmentLine.Columns.Add("HomeAWBNumber", Type.GetType("System.String"))
        dtOrderShipmentLine.Columns.Add("MasterAWBNumber", Type.GetType("System.String"))

        Return dtOrderShipmentLine

    End Function

    ''' <summary>
    ''' Returns the shipment's lines with the boxes already placed in files subtracted, cleaned and
    ''' copied into the typed export table, or Nothing when no line remains. Only the first file
    ''' line with the same OrderShipmentLineId is used. Example: ncajas 10 against Boxes 4 becomes
    ''' 6; ncajas 4 against Boxes 4 is removed; ncajas 3 against Boxes 4 stays 3.
    ''' </summary>
    Public Function GetJalreRiaOrderShipmentLines(ByVal OrderShipmentId As Integer) As DataTable

        Dim dataManagerShipping As New DataManagerShipping(_JalriNoConnString)
        Dim drShipmentLinesFile() As DataRow
        Dim dtOrderShipmentLines As DataTable
        Dim dtJalreRiaOrderShipmentLines As DataTable
        Dim newQuantity As Integer
        Dim selectBoxForDeleting As New List(Of Integer)

        ' The typed structure is built first so ImportRow below converts each value to the export
        ' column types and lengths.
        dtJalreRiaOrderShipmentLines = GetJalreRiaOrderShipmentLinesDataTableStructure()
        dtOrderShipmentLines = dataManagerShipping.GetJalreRiaOrderShipmentLines(OrderShipmentId)
        Dim dtOrderShipmentLinesFile As DataTable = dataManagerShipping.GetOrderShipmentFileLinesDataTable(OrderShipmentId)

        ' With no file lines at all, the subtraction is skipped and every line goes out unchanged.
        If dtOrderShipmentLinesFile.Rows.Count > 0 Then
            For Each FileLine As DataRow In dtOrderShipmentLines.Rows
                drShipmentLinesFile = dtOrderShipmentLinesFile.Select("OrderShipmentLineId = " & FileLine("OrderShipmentLineId").ToString())

                If drShipmentLinesFile.Length > 0 Then
                    If CInt(FileLine("ncajas").ToString()) > CInt(drShipmentLinesFile(0)("Boxes").ToString()) Then
                        newQuantity = CInt(FileLine("ncajas").ToString()) - CInt(drShipmentLinesFile(0)("Boxes").ToString())
                        FileLine("ncajas") = newQuantity
                    ElseIf CInt(FileLine("ncajas").ToString()) = CInt(drShipmentLinesFile(0)("Boxes").ToString()) Then

                        ' Rows are only noted here, since deleting inside the For Each would
                        ' change the collection being enumerated.
                        selectBoxForDeleting.Add(dtOrderShipmentLines.Rows.IndexOf(FileLine))

                    End If

                End If


            Next

            ' For rows that were loaded rather than newly added, Delete only marks them until
            ' AcceptChanges, so every stored index still points at the same row while this loop
            ' runs.
            For Each x As Integer In selectBoxForDeleting
                dtOrderShipmentLines.Rows(x).Delete()
            Next

            ' AcceptChanges removes the marked rows, so the copy loop and the final count see only
            ' the rows that remain.
            dtOrderShipmentLines.AcceptChanges()
        End If


        ' ClearJalreRiaShipmentLineUnusableData accepts each row's changes, so every row is
        ' imported in the Unchanged state.
        For Each drRow As DataRow In dtOrderShipmentLines.Rows

            ClearJalreRiaShipmentLineUnusableData(drRow)
            dtJalreRiaOrderShipmentLines.ImportRow(drRow)

        Next

        ' Nothing rather than an empty table tells callers that nothing is left to export for this
        ' shipment.
        If dtOrderShipmentLines.Rows.Count = 0 Then
            dtJalreRiaOrderShipmentLines = Nothing
        End If

        Return dtJalreRiaOrderShipmentLines

    End Function

    ''' <summary>
    ''' Prepares rows for one file. AllLines chooses which DataManagerShipping query is run for the
    ''' id; every row's dimemp is set to the trimmed CompanyCode, comercia values longer than two
    ''' characters are rejected, and the rows are regrouped by GetOrderByFullesDt before being
    ''' cleaned and copied into the typed table. Returns Nothing when no row comes out.
    ''' </summary>
    Public Function GetJalreRiaOrderShipmentFileLines(ByVal OrderShipmentFileId As Integer, _
        ByVal AllLines As Boolean, ByVal CompanyCode As String) As DataTable

        Dim dataManagerShipping As New DataManagerShipping(_JalriNoConnString)
        Dim drShipmentLinesFile() As DataRow
        Dim dtJalreRiaOrderShipmentLines As DataTable = GetJalreRiaOrderShipmentLinesDataTableStructure()
        Dim dtOrderShipmentLines As DataTable

        If AllLines Then
            dtOrderShipmentLines = dataManagerShipping.GetJalreRiaOrderShipmentLines(OrderShipmentFileId)
        Else
            dtOrderShipmentLines = dataManagerShipping.GetJalreRiaOrderShipmentFileLines(OrderShipmentFileId)
        End If

        For Each drRowLines As DataRow In dtOrderShipmentLines.Rows
            ' CompanyCode is trimmed but not shortened; the typed table's dimemp column accepts at
            ' most two characters.
            drRowLines("dimemp") = CompanyCode.Trim()
        Next

        drShipmentLinesFile = dtOrderShipmentLines.Select("LEN(comercia) > 2")

        If drShipmentLinesFile.Length > 0 Then
            ' Runs on the whole table before any regrouping, so one long code stops the file
            ' before any row is moved.
            Throw New Exception("Error! Customer Code has more than 2 digits.")
        End If

        'validando que cumpla con las condiciones.
        dtOrderShipmentLines = GetOrderByFullesDt(dtOrderShipmentLines)

        ' Iterates the table GetOrderByFullesDt returned, not the one read from the database,
        ' which that method empties.
        For Each drRow As DataRow In dtOrderShipmentLines.Rows

            ClearJalreRiaShipmentLineUnusableData(drRow)
            dtJalreRiaOrderShipmentLines.ImportRow(drRow)

        Next

        ' Counted on the typed table after every row was imported.
        If dtJalreRiaOrderShipmentLines.Rows.Count = 0 Then
            dtJalreRiaOrderShipmentLines = Nothing
        End If

        Return dtJalreRiaOrderShipmentLines

    End Function

    ''' <summary>
    ''' Regroups the rows of dtJalreRiaOrderShipmentFilesLines, one comercia at a time, into a new
    ''' table where rows come out in runs whose equ_full values add to whole units. Three passes
    ''' move rows, splitting some: whole parts per box size, then fractional rows matched or split
    ''' by the fixed fractions of the Select Case, then the filter list with GetFullesOneToOne. The
    ''' input table is changed in place and must end empty; any row left makes the method throw.
    ''' </summary>
    Private Function GetOrderByFullesDt(ByVal dtJalreRiaOrderShipmentFilesLines As DataTable) As DataTable
        Dim tipoCaja As String
        Dim intBoxType As Integer
        Dim dataManagerCustomers As New DataManagerCustomers(_JalriNoConnString)
        Dim dicTypeBox As Dictionary(Of Integer, String)
        Dim drBoxeSize As DataRow()
        Dim quantity As Integer
        Dim drRows As DataRow()
        Dim equ_full As Decimal
        Dim dtBoxeSizes As DataTable
        Dim dtResult As New DataTable
        Dim fillingSearch As String
        Dim Flor As String = ""
        Dim CodCaja As String = ""
        ' 0.125, the step that GetSplitDecimal subtracts in multiples.
        Dim minimumFraction As Decimal = New Decimal(12.5 / 100)
        fillingSearch = ""
        Dim pos As Integer
        Dim isLinesFinallyFunponesCuartosyQuintos As Boolean
        Dim commodityList As List(Of String)
        Dim boxForErase As List(Of Integer)
        Dim selectfilterCollection As List(Of String)
        Dim selectFilter As String
        Dim tipoCajaUsada = ""
        isLinesFinallyFunponesCuartosyQuintos = False
        selectfilterCollection = New List(Of String)
        boxForErase = New List(Of Integer)
        commodityList = New List(Of String)
        dicTypeBox = New Dictionary(Of Integer, String)

        ' Filters run from most to least specific; placeholders are filled from a row's comercia,
        ' CodCaja, TipCaja and Flor, and GetSplitDecimal stops at the first filter that finds a
        ' row.
        selectfilterCollection.Add("comercia = '<comercia>' AND CodCaja = '<CodCaja>' AND TipCaja = '<TipCaja>'")
        selectfilterCollection.Add("comercia = '<comercia>' AND Flor = '<Flor>' AND TipCaja = '<TipCaja>'")
        selectfilterCollection.Add("comercia = '<comercia>' AND TipCaja = '<TipCaja>'")
        selectfilterCollection.Add("comercia = '<comercia>' AND CodCaja = '<CodCaja>'")
        selectfilterCollection.Add("comercia = '<comercia>' AND Flor = '<Flor>'")
        selectfilterCollection.Add("comercia = '<comercia>'")

        ' Each box-size row supplies BoxSizeCode, Type, FullEquivalentFactor and FullEquivalent;
        ' any TipCaja looked up below without a matching BoxSizeCode makes drBoxeSize(0) throw.
        dtBoxeSizes = dataManagerCustomers.GetBoxesSize()

        Try
            ' Builds, per Type, a comma-separated list of quoted codes: codes A and B of Type 1
            ' give 'A','B'. Because the list always contains quotes it is never one character
            ' long, so GetFullesOneToOne always takes its Flor and IN-list branch with it.
            For Each drBoxSize As DataRow In dtBoxeSizes.Rows

                If dicTypeBox.ContainsKey(CInt(drBoxSize("Type").ToString.Trim)) Then
                    dicTypeBox(CInt(drBoxSize("Type").ToString.Trim)) &= (",'" & drBoxSize("BoxSizeCode").ToString().Trim & "'")
                Else
                    dicTypeBox.Add(CInt(drBoxSize("Type").ToString.Trim), "'" & drBoxSize("BoxSizeCode").ToString().Trim & "'")
                End If

            Next

            dtResult = GetJalreRiaOrderShipmentLinesDataTableStructure()

            ' Distinct comercia values in the order they first appear; each is processed through
            ' all three passes before the next.
            For Each drShipment As DataRow In dtJalreRiaOrderShipmentFilesLines.Rows
                If Not commodityList.Contains(drShipment("comercia").ToString()) Then
                    commodityList.Add(drShipment("comercia").ToString())
                End If
            Next

            For Each commodity As String In commodityList

                'Poniendo linea a X cliente completo.
                For Each drBoxSize As DataRow In dtBoxeSizes.Rows
                    ' After this loop tipoCaja, intBoxType, equ_full and quantity keep the values
                    ' of the last box-size row; the later passes read intBoxType and pass the
                    ' others on.
                    tipoCaja = drBoxSize("BoxSizeCode").ToString
                    intBoxType = CInt(drBoxSize("Type").ToString)
                    equ_full = drBoxSize("FullEquivalentFactor").ToString
                    quantity = drBoxSize("FullEquivalent").ToString
                    ' The sort keeps rows of one vuelo, Cliente and Sopo together before
                    ' GetIntegerSplitFulles walks them.
                    fillingSearch = "comercia = '" & commodity.ToString() & "' AND tipcaja='" & tipoCaja.Trim() & "'"
                    drRows = dtJalreRiaOrderShipmentFilesLines.Select(fillingSearch _
                            & "", "Comercia, vuelo, Cliente, Sopo, Tipcaja, Codcaja, Equ_full ASC")

                    ' Pass one moves the whole-unit part of each row of this comercia and box code
                    ' into the result, with equ_full holding FullEquivalentFactor as BoxSize.
                    GetIntegerSplitFulles(dtResult, dtJalreRiaOrderShipmentFilesLines, drRows, commodity, equ_full, tipoCaja.ToString(), quantity)

                Next

                'Buscando cuartos Y puntocincos.
                For pos = 0 To dtJalreRiaOrderShipmentFilesLines.Rows.Count - 1

                    ' Pass two scans every remaining row, of any comercia, and branches on its
                    ' exact equ_full. Decimal equality ignores trailing zeros, so 0.8750 matches
                    ' 0.875; unlisted values, such as 0.6 or whole numbers, are skipped. Each case
                    ' tries splits in a fixed order and, after one succeeds, asks GetFullesDecimal
                    ' to move a run that makes a unit; success sets pos to -1 so the scan restarts
                    ' at row 0.
                    Select Case CDec(dtJalreRiaOrderShipmentFilesLines.Rows(pos)("equ_full").ToString())

                        ' 0.875 needs a 0.125 partner: splitting a 0.625 or a 0.375 with
                        ' ValueSplit 1 leaves a 0.125 row (0.875 + 0.125 = 1). Failing both, a
                        ' 0.875 row is cut by the three-part split into 0.125, 0.25 and 0.5.
                        Case New Decimal(8.75 / 10)

                            drRows = dtJalreRiaOrderShipmentFilesLines.Select("comercia = '" & commodity & "'")

                            If drRows.Length > 0 Then

                                ' The box code of the first row of this comercia stands for the
                                ' whole comercia when FullEquivalent is chosen.
                                tipoCajaUsada = drRows(0)("TipCaja").ToString().Trim()

                                drBoxeSize = dtBoxeSizes.Select("BoxSizeCode ='" & tipoCajaUsada & "'")
                                ' quantity decides GetFullesDecimal's rule: an even value pairs
                                ' fractions, an odd one sums R rows.
                                quantity = drBoxeSize(0)("FullEquivalent")

                                If GetSplitDecimal(dtResult, dtJalreRiaOrderShipmentFilesLines, dtJalreRiaOrderShipmentFilesLines.Rows(pos), commodity, _
                                    New Decimal(6.25 / 10), selectfilterCollection, quantity, dtBoxeSizes, minimumFraction, Decimal.One) Then
                                    If GetFullesDecimal(dtResult, dtJalreRiaOrderShipmentFilesLines, drRows, commodity, equ_full, tipoCaja.ToString(), quantity) Then
                                        pos = -1
                                    End If

                                ElseIf GetSplitDecimal(dtResult, dtJalreRiaOrderShipmentFilesLines, dtJalreRiaOrderShipmentFilesLines.Rows(pos), commodity, _
                                        New Decimal(3.75 / 10), selectfilterCollection, quantity, dtBoxeSizes, minimumFraction, Decimal.One) Then
                                    If GetFullesDecimal(dtResult, dtJalreRiaOrderShipmentFilesLines, drRows, commodity, equ_full, tipoCaja.ToString(), quantity) Then
                                        pos = -1
                                    End If

                                ElseIf GetSplitDecimal(dtResult, dtJalreRiaOrderShipmentFilesLines, dtJalreRiaOrderShipmentFilesLines.Rows(pos), commodity, _
                                        New Decimal(8.75 / 10), selectfilterCollection, quantity, dtBoxeSizes, minimumFraction) Then
                                    ' The three-part split deletes the row it cuts, so the rows
                                    ' are selected again before GetFullesDecimal sees them.
                                    drRows = dtJalreRiaOrderShipmentFilesLines.Select("comercia = '" & commodity & "'")
                                    If GetFullesDecimal(dtResult, dtJalreRiaOrderShipmentFilesLines, drRows, commodity, equ_full, tipoCaja.ToString(), quantity) Then
                                        pos = -1
                                    End If

                                End If

                            End If

                        ' Order for 0.75: split a 0.75 with ValueSplit 2 into 0.5 and 0.25 (0.75 +
                        ' 0.25 = 1); split a 0.5 with ValueSplit 0.5; split a 0.625 or a 0.375
                        ' with ValueSplit 1 to leave 0.125; finally split a 0.625 with ValueSplit
                        ' 3 into 0.25 and 0.375.
                        Case New Decimal(0.75)

                            drRows = dtJalreRiaOrderShipmentFilesLines.Select("comercia = '" & commodity & "'")

                            If drRows.Length > 0 Then

                                tipoCajaUsada = drRows(0)("TipCaja").ToString().Trim()

                                drBoxeSize = dtBoxeSizes.Select("BoxSizeCode ='" & tipoCajaUsada & "'")
                                quantity = drBoxeSize(0)("FullEquivalent")

                                If GetSplitDecimal(dtResult, dtJalreRiaOrderShipmentFilesLines, dtJalreRiaOrderShipmentFilesLines.Rows(pos), commodity, _
                                        New Decimal(0.75), selectfilterCollection, quantity, dtBoxeSizes, minimumFraction, New Decimal(2)) Then
                                    If GetFullesDecimal(dtResult, dtJalreRiaOrderShipmentFilesLines, drRows, commodity, equ_full, tipoCaja.ToString(), quantity) Then
                                        pos = -1
                                    End If
                                ElseIf GetSplitDecimal(dtResult, dtJalreRiaOrderShipmentFilesLines, dtJalreRiaOrderShipmentFilesLines.Rows(pos), commodity, _
                                        New Decimal(0.5), selectfilterCollection, quantity, dtBoxeSizes, minimumFraction, New Decimal(0.5)) Then
                                    If GetFullesDecimal(dtResult, dtJalreRiaOrderShipmentFilesLines, drRows, commodity, equ_full, tipoCaja.ToString(), quantity) Then
                                        pos = -1
                                    End If

                                ElseIf GetSplitDecimal(dtResult, dtJalreRiaOrderShipmentFilesLines, dtJalreRiaOrderShipmentFilesLines.Rows(pos), commodity, _
                                        New Decimal(6.25 / 10), selectfilterCollection, quantity, dtBoxeSizes, minimumFraction, Decimal.One) Then
                                    If GetFullesDecimal(dtResult, dtJalreRiaOrderShipmentFilesLines, drRows, commodity, equ_full, tipoCaja.ToString(), quantity) Then
                                        pos = -1
                                    End If

                                ElseIf GetSplitDecimal(dtResult, dtJalreRiaOrderShipmentFilesLines, dtJalreRiaOrderShipmentFilesLines.Rows(pos), commodity, _
                                        New Decimal(3.75 / 10), selectfilterCollection, quantity, dtBoxeSizes, minimumFraction, Decimal.One) Then
                                    If GetFullesDecimal(dtResult, dtJalreRiaOrderShipmentFilesLines, drRows, commodity, equ_full, tipoCaja.ToString(), quantity) Then
                                        pos = -1
                                    End If

                                ElseIf GetSplitDecimal(dtResult, dtJalreRiaOrderShipmentFilesLines, dtJalreRiaOrderShipmentFilesLines.Rows(pos), commodity, _
                                    New Decimal(6.25 / 10), selectfilterCollection, quantity, dtBoxeSizes, minimumFraction, New Decimal(3)) Then
                                    If GetFullesDecimal(dtResult, dtJalreRiaOrderShipmentFilesLines, drRows, commodity, equ_full, tipoCaja.ToString(), quantity) Then
                                        pos = -1
                                    End If
                                End If
                            End If

                        ' Thirds try GetFullesDecimal first, with no split; only if that fails is
                        ' a row of the same value split with ValueSplit 1, the rows selected again
                        ' and the run retried.
                        Case New Decimal(0.667), New Decimal(0.666), New Decimal(0.67)

                            drRows = dtJalreRiaOrderShipmentFilesLines.Select("comercia = '" & commodity & "'")

                            If drRows.Length > 0 Then

                                ' R is used whatever the rows' own codes are, so R's
                                ' FullEquivalent decides the rule in GetFullesDecimal.
                                tipoCajaUsada = "R"

                                drBoxeSize = dtBoxeSizes.Select("BoxSizeCode ='" & tipoCajaUsada & "'")
                                quantity = drBoxeSize(0)("FullEquivalent")

                                If GetFullesDecimal(dtResult, dtJalreRiaOrderShipmentFilesLines, drRows, commodity, equ_full, tipoCaja.ToString(), quantity) Then
                                    pos = -1
                                ElseIf GetSplitDecimal(dtResult, dtJalreRiaOrderShipmentFilesLines, dtJalreRiaOrderShipmentFilesLines.Rows(pos), commodity, _
                                    CDec(dtJalreRiaOrderShipmentFilesLines.Rows(pos)("equ_full").ToString()), selectfilterCollection, quantity, dtBoxeSizes, minimumFraction, Decimal.One) Then
                                    drRows = dtJalreRiaOrderShipmentFilesLines.Select("comercia = '" & commodity & "'")
                                    If GetFullesDecimal(dtResult, dtJalreRiaOrderShipmentFilesLines, drRows, commodity, equ_full, tipoCaja.ToString(), quantity) Then
                                        pos = -1
                                    End If
                                End If

                            End If

                        ' Order for 0.625: a 0.75 split with ValueSplit 2 gives 0.5 and 0.25; a
                        ' 0.5 split with ValueSplit 0.5; a 0.625 split with ValueSplit 3 gives
                        ' 0.25 and 0.375 (0.625 + 0.375 = 1); a 0.875 split with ValueSplit 3
                        ' gives 0.5 and 0.375.
                        Case New Decimal(0.625)

                            drRows = dtJalreRiaOrderShipmentFilesLines.Select("comercia = '" & commodity & "'")

                            If drRows.Length > 0 Then

                                tipoCajaUsada = drRows(0)("TipCaja").ToString().Trim()

                                drBoxeSize = dtBoxeSizes.Select("BoxSizeCode ='" & tipoCajaUsada & "'")
                                quantity = drBoxeSize(0)("FullEquivalent")

                                If GetSplitDecimal(dtResult, dtJalreRiaOrderShipmentFilesLines, dtJalreRiaOrderShipmentFilesLines.Rows(pos), commodity, _
                                    New Decimal(0.75), selectfilterCollection, quantity, dtBoxeSizes, minimumFraction, New Decimal(2)) Then
                                    If GetFullesDecimal(dtResult, dtJalreRiaOrderShipmentFilesLines, drRows, commodity, equ_full, tipoCaja.ToString(), quantity) Then
                                        pos = -1
                                    End If

                                ElseIf GetSplitDecimal(dtResult, dtJalreRiaOrderShipmentFilesLines, dtJalreRiaOrderShipmentFilesLines.Rows(pos), commodity, _
                                    New Decimal(0.5), selectfilterCollection, quantity, dtBoxeSizes, minimumFraction, New Decimal(0.5)) Then
                                    If GetFullesDecimal(dtResult, dtJalreRiaOrderShipmentFilesLines, drRows, commodity, equ_full, tipoCaja.ToString(), quantity) Then
                                        pos = -1
                                    End If

                                ElseIf GetSplitDecimal(dtResult, dtJalreRiaOrderShipmentFilesLines, dtJalreRiaOrderShipmentFilesLines.Rows(pos), commodity, _
                                    New Decimal(0.625), selectfilterCollection, quantity, dtBoxeSizes, minimumFraction, New Decimal(3)) Then
                                    If GetFullesDecimal(dtResult, dtJalreRiaOrderShipmentFilesLines, drRows, commodity, equ_full, tipoCaja.ToString(), quantity) Then
                                        pos = -1
                                    End If

                                ElseIf GetSplitDecimal(dtResult, dtJalreRiaOrderShipmentFilesLines, dtJalreRiaOrderShipmentFilesLines.Rows(pos), commodity, _
                                    New Decimal(0.875), selectfilterCollection, quantity, dtBoxeSizes, minimumFraction, New Decimal(3)) Then
                                    If GetFullesDecimal(dtResult, dtJalreRiaOrderShipmentFilesLines, drRows, commodity, equ_full, tipoCaja.ToString(), quantity) Then
                                        pos = -1
                                    End If

                                End If

                            End If

                        ' For 0.5 only one split is tried: a 0.75 with ValueSplit 4 becomes 0.25
                        ' and 0.5, giving 0.5 a 0.5 partner.
                        Case New Decimal(0.5)

                            drRows = dtJalreRiaOrderShipmentFilesLines.Select("comercia = '" & commodity & "'")

                            If drRows.Length > 0 Then
                                tipoCajaUsada = drRows(0)("TipCaja").ToString().Trim()

                                drBoxeSize = dtBoxeSizes.Select("BoxSizeCode ='" & tipoCajaUsada & "'")
                                quantity = drBoxeSize(0)("FullEquivalent")

                                If GetSplitDecimal(dtResult, dtJalreRiaOrderShipmentFilesLines, dtJalreRiaOrderShipmentFilesLines.Rows(pos), commodity, _
                                    New Decimal(0.75), selectfilterCollection, quantity, dtBoxeSizes, minimumFraction, New Decimal(4)) Then
                                    If GetFullesDecimal(dtResult, dtJalreRiaOrderShipmentFilesLines, drRows, commodity, equ_full, tipoCaja.ToString(), quantity) Then
                                        pos = -1
                                    End If

                                End If

                            End If

                        ' For 0.375 the table is accepted and selected again before each step,
                        ' since each split adds or deletes rows. Order: a 0.5 split with
                        ' ValueSplit 0.5, a 0.75 split with ValueSplit 2, then the three-part
                        ' split of a 0.875.
                        Case New Decimal(0.375)

                            dtJalreRiaOrderShipmentFilesLines.AcceptChanges()
                            drRows = dtJalreRiaOrderShipmentFilesLines.Select("comercia = '" & commodity & "'")

                            If drRows.Length > 0 Then
                                tipoCajaUsada = drRows(0)("TipCaja").ToString().Trim()

                                drBoxeSize = dtBoxeSizes.Select("BoxSizeCode ='" & tipoCajaUsada & "'")
                                quantity = drBoxeSize(0)("FullEquivalent")

                                If GetSplitDecimal(dtResult, dtJalreRiaOrderShipmentFilesLines, dtJalreRiaOrderShipmentFilesLines.Rows(pos), commodity, _
                                    New Decimal(0.5), selectfilterCollection, quantity, dtBoxeSizes, minimumFraction, New Decimal(0.5)) Then

                                    dtJalreRiaOrderShipmentFilesLines.AcceptChanges()
                                    drRows = dtJalreRiaOrderShipmentFilesLines.Select("comercia = '" & commodity & "'")
                                    If GetFullesDecimal(dtResult, dtJalreRiaOrderShipmentFilesLines, drRows, commodity, equ_full, tipoCaja.ToString(), quantity) Then
                                        pos = -1
                                    End If

                                Else
                                    dtJalreRiaOrderShipmentFilesLines.AcceptChanges()
                                    drRows = dtJalreRiaOrderShipmentFilesLines.Select("comercia = '" & commodity & "'")
                                    If GetSplitDecimal(dtResult, dtJalreRiaOrderShipmentFilesLines, dtJalreRiaOrderShipmentFilesLines.Rows(pos), commodity, _
                                        New Decimal(0.75), selectfilterCollection, quantity, dtBoxeSizes, minimumFraction, New Decimal(2)) Then
                                        dtJalreRiaOrderShipmentFilesLines.AcceptChanges()
                                        drRows = dtJalreRiaOrderShipmentFilesLines.Select("comercia = '" & commodity & "'")

                                        If GetFullesDecimal(dtResult, dtJalreRiaOrderShipmentFilesLines, drRows, commodity, equ_full, tipoCaja.ToString(), quantity) Then
                                            pos = -1
                                        End If
                                    Else
                                        dtJalreRiaOrderShipmentFilesLines.AcceptChanges()
                                        drRows = dtJalreRiaOrderShipmentFilesLines.Select("comercia = '" & commodity & "'")

                                        If GetSplitDecimal(dtResult, dtJalreRiaOrderShipmentFilesLines, dtJalreRiaOrderShipmentFilesLines.Rows(pos), commodity, _
                                        New Decimal(8.75 / 10), selectfilterCollection, quantity, dtBoxeSizes, minimumFraction) Then

                                            dtJalreRiaOrderShipmentFilesLines.AcceptChanges()
                                            drRows = dtJalreRiaOrderShipmentFilesLines.Select("comercia = '" & commodity & "'")
                                            If GetFullesDecimal(dtResult, dtJalreRiaOrderShipmentFilesLines, drRows, commodity, equ_full, tipoCaja.ToString(), quantity) Then
                                                pos = -1
                                            End If
                                        End If

                                    End If

                                End If

                            End If

                        ' Math.Round(0.33, 2) is 0.33, so this case matches 0.33 and 0.333. With
                        ' box code R, only GetFullesDecimal's summing rule is tried and no split
                        ' is made.
                        Case New Decimal(Math.Round(0.33, 2)), New Decimal(0.333)

                            drRows = dtJalreRiaOrderShipmentFilesLines.Select("comercia = '" & commodity & "'")

                            If drRows.Length > 0 Then
                                tipoCajaUsada = "R"

                                drBoxeSize = dtBoxeSizes.Select("BoxSizeCode ='" & tipoCajaUsada & "'")
                                quantity = drBoxeSize(0)("FullEquivalent")

                                If GetFullesDecimal(dtResult, dtJalreRiaOrderShipmentFilesLines, drRows, commodity, equ_full, tipoCaja.ToString(), quantity) Then
                                    pos = -1
                                End If

                            End If

                        ' For 0.25: a 0.375 split with ValueSplit 1 gives 0.25 and 0.125; a 0.875
                        ' split with ValueSplit 6 gives 0.125 and leaves 0.75 (0.25 + 0.75 = 1).
                        Case New Decimal(0.25)

                            drRows = dtJalreRiaOrderShipmentFilesLines.Select("comercia = '" & commodity & "'")
                            If drRows.Length > 0 Then
                                tipoCajaUsada = drRows(0)("TipCaja").ToString().Trim()

                                drBoxeSize = dtBoxeSizes.Select("BoxSizeCode ='" & tipoCajaUsada & "'")
                                quantity = drBoxeSize(0)("FullEquivalent")

                                If GetSplitDecimal(dtResult, dtJalreRiaOrderShipmentFilesLines, dtJalreRiaOrderShipmentFilesLines.Rows(pos), commodity, _
                                    New Decimal(3.75 / 10), selectfilterCollection, quantity, dtBoxeSizes, minimumFraction, Decimal.One) Then
                                    If GetFullesDecimal(dtResult, dtJalreRiaOrderShipmentFilesLines, drRows, commodity, equ_full, tipoCaja.ToString(), quantity) Then
                                        pos = -1
                                    End If
                                ElseIf GetSplitDecimal(dtResult, dtJalreRiaOrderShipmentFilesLines, dtJalreRiaOrderShipmentFilesLines.Rows(pos), commodity, _
                                        New Decimal(8.75 / 10), selectfilterCollection, quantity, dtBoxeSizes, minimumFraction, New Decimal(6)) Then
                                    If GetFullesDecimal(dtResult, dtJalreRiaOrderShipmentFilesLines, drRows, commodity, equ_full, tipoCaja.ToString(), quantity) Then
                                        pos = -1
                                    End If
                                End If
                            End If

                        ' For 0.125: a 0.5 split with ValueSplit 2 gives two 0.25 rows; a 0.375
                        ' split with ValueSplit 1 gives 0.25 and 0.125; a 0.75 split with
                        ' ValueSplit 2 gives 0.5 and 0.25.
                        Case New Decimal(0.125)
                            drRows = dtJalreRiaOrderShipmentFilesLines.Select("comercia = '" & commodity & "'")

                            If drRows.Length > 0 Then

                                tipoCajaUsada = drRows(0)("TipCaja").ToString().Trim()

                                drBoxeSize = dtBoxeSizes.Select("BoxSizeCode ='" & tipoCajaUsada & "'")
                                quantity = drBoxeSize(0)("FullEquivalent")

                                If GetSplitDecimal(dtResult, dtJalreRiaOrderShipmentFilesLines, dtJalreRiaOrderShipmentFilesLines.Rows(pos), commodity, _
                                            New Decimal(0.5), selectfilterCollection, quantity, dtBoxeSizes, minimumFraction, New Decimal(2)) Then
                                    If GetFullesDecimal(dtResult, dtJalreRiaOrderShipmentFilesLines, drRows, commodity, equ_full, tipoCaja.ToString(), quantity) Then
                                        pos = -1
                                    End If

                                ElseIf GetSplitDecimal(dtResult, dtJalreRiaOrderShipmentFilesLines, dtJalreRiaOrderShipmentFilesLines.Rows(pos), commodity, _
                                        New Decimal(3.75 / 10), selectfilterCollection, quantity, dtBoxeSizes, minimumFraction, Decimal.One) Then
                                    If GetFullesDecimal(dtResult, dtJalreRiaOrderShipmentFilesLines, drRows, commodity, equ_full, tipoCaja.ToString(), quantity) Then
                                        pos = -1
                                    End If

                                ElseIf GetSplitDecimal(dtResult, dtJalreRiaOrderShipmentFilesLines, dtJalreRiaOrderShipmentFilesLines.Rows(pos), commodity, _
                                        New Decimal(0.75), selectfilterCollection, quantity, dtBoxeSizes, minimumFraction, New Decimal(2)) Then
                                    If GetFullesDecimal(dtResult, dtJalreRiaOrderShipmentFilesLines, drRows, commodity, equ_full, tipoCaja.ToString(), quantity) Then
                                        pos = -1
                                    End If
                                End If

                            End If

                    End Select

                    'Comprobando si la lista llego al final.
                    dtJalreRiaOrderShipmentFilesLines.AcceptChanges()

                    ' The For bound is fixed when the loop starts while rows are added and
                    ' removed, so this check ends the scan at the current last row; with pos at -1
                    ' and rows left, the scan restarts at 0. An empty table also ends it, since -1
                    ' >= -1.
                    If pos >= dtJalreRiaOrderShipmentFilesLines.Rows.Count - 1 Then
                        Exit For
                    End If

                Next


                ' Pass three takes each filter in turn, filled from the first remaining row of
                ' this comercia, and lets GetFullesOneToOne move runs of the matching rows, sorted
                ' by equ_full, until a call changes nothing.
                For Each selectFilter In selectfilterCollection

                    'Linea completas por filtros pendendientes.
                    drRows = dtJalreRiaOrderShipmentFilesLines.Select("comercia = '" & commodity.ToString() & "'")

                    If drRows.Length > 0 Then

                        ' Values come from the first remaining row of this comercia, so each
                        ' filter is narrowed to that row's CodCaja, TipCaja and Flor.
                        CodCaja = drRows(0)("CodCaja").ToString().Trim()
                        tipoCajaUsada = drRows(0)("TipCaja").ToString().Trim()
                        Flor = drRows(0)("Flor").ToString().Trim()
                        fillingSearch = selectFilter.Replace("<comercia>", commodity).Replace("<CodCaja>", CodCaja).Replace("<TipCaja>", tipoCajaUsada).Replace("<Flor>", Flor)
                        drBoxeSize = dtBoxeSizes.Select("BoxSizeCode ='" & tipoCajaUsada & "'")
                        ' quantity comes from the first row's box code, while the code list passed
                        ' below comes from intBoxType, the Type of the last box-size row.
                        quantity = drBoxeSize(0)("FullEquivalent")
                        drRows = dtJalreRiaOrderShipmentFilesLines.Select(fillingSearch _
                            & "", " Equ_full ASC")

                        If drRows.Length > 0 Then

                            ' The inner For acts as a repeat-until-stable loop: after each
                            ' GetFullesOneToOne call the rows are selected again; an unchanged
                            ' count ends it, any change sets c to -1 so it runs again. pos is
                            ' reset to the new last index, but the For bound keeps its first value
                            ' and is not reached while c keeps restarting.
                            pos = drRows.Length - 1

                            For c As Integer = 0 To pos

                                GetFullesOneToOne(dtResult, dtJalreRiaOrderShipmentFilesLines, drRows, commodity.ToString(), equ_full, dicTypeBox(intBoxType).ToString().Trim(), quantity)
                                drRows = dtJalreRiaOrderShipmentFilesLines.Select(fillingSearch _
                                   & "", "Comercia, vuelo, Cliente, Sopo, Tipcaja, Codcaja, Equ_full ASC")
                                If pos = drRows.Length - 1 Then
                                    Exit For
                                Else
                                    c = -1
                                    pos = drRows.Length - 1
                                End If

                            Next
                        End If

                        drRows = dtJalreRiaOrderShipmentFilesLines.Select(fillingSearch _
                               & "", "Comercia, vuelo, Cliente, Sopo, Tipcaja, Codcaja, Equ_full ASC")

                    End If

                Next
            Next

            ' Rows left after all three passes could not be placed into whole units, so the call
            ' fails; by then the input table has already been changed.
            If dtJalreRiaOrderShipmentFilesLines.Rows.Count > 0 Then
                Throw New Exception("Error creating file(s), error Full boxes")
            End If

        Catch ex As Exception
            ' Any failure, including a missing box code or a Select error, goes on to
            ' GetJalreRiaOrderShipmentFileLines.
            Throw (ex)
        End Try

        Return dtResult

    End Function

    ''' <summary>
    ''' Moves the whole-unit part of rows to the result. For a row with equ_full of at least 1, the
    ''' whole part divided by BoxSize gives how many ncajas belong to it; if fewer than the row's
    ''' ncajas, the row is split into a whole part moved to the result and a remainder added back to
    ''' the working table; if equal, the row moves as is; if more, it stays. After each change the
    ''' rows are selected again and the scan restarts.
    ''' </summary>
    Private Sub GetIntegerSplitFulles(ByRef dtOrderShipmentOrderFulles As DataTable, _
        ByRef dtJalreRiaOrderShipmentFilesLines As DataTable, ByVal drOrderShipments As DataRow(),
        ByVal Customer As String, ByVal BoxSize As Decimal, ByVal BoxType As String, ByVal FullEquivalent As Integer)

        Dim localFullesPerBox As Integer
        Dim localEquFullSplit As DataRow
        Dim pos As Integer
        Dim quCajasFull As Integer
        Dim quCajasLinea As Integer
        pos = drOrderShipments.Length - 1

        For c As Integer = 0 To pos
            ' The For bound is fixed at the first length; this check stops the loop when a later
            ' selection is shorter.
            If c > pos Then
                Exit For
            End If

            ' x - (x - Int(x)) is Int(x), the whole part: 2.5 gives 2 and 0.75 gives 0, so rows
            ' below 1 are skipped.
            localFullesPerBox = CDec(drOrderShipments(c)("equ_full").ToString()) - (CDec(drOrderShipments(c)("equ_full").ToString()) - Int(CDec(drOrderShipments(c)("equ_full").ToString())))

            If localFullesPerBox >= 1 Then
                ' Integer assignment rounds the quotient. With BoxSize 0.5 a whole part of 2 gives
                ' 4; with BoxSize 0.333, 1 / 0.333 is about 3.003 and gives 3. A BoxSize of 0
                ' makes the division throw.
                quCajasFull = localFullesPerBox / BoxSize
                localEquFullSplit = dtJalreRiaOrderShipmentFilesLines.NewRow
                ' The remainder row starts as a full copy of the row and then gets the leftover
                ' ncajas and equ_full.
                localEquFullSplit.ItemArray = drOrderShipments(c).ItemArray


                quCajasLinea = localEquFullSplit("ncajas")

                If quCajasFull < quCajasLinea Then

                    ' Example: equ_full 2.5, ncajas 5 and BoxSize 0.5 leave 1 in the copy with
                    ' equ_full 0.5, while the row keeps 4 and 2.0.
                    localEquFullSplit("ncajas") = (quCajasLinea - quCajasFull).ToString

                    drOrderShipments(c)("ncajas") = quCajasFull.ToString

                    ' For an even FullEquivalent the products are stored as computed; for an odd
                    ' one they are rounded to three places, so 3 × 0.333 is stored as 0.999 and 1
                    ' × 0.333 as 0.333.
                    If FullEquivalent Mod 2 = 0 Then
                        drOrderShipments(c)("equ_full") = (quCajasFull * BoxSize).ToString
                        localEquFullSplit("equ_full") = ((quCajasLinea - quCajasFull) * BoxSize).ToString
                    Else

                        localEquFullSplit("equ_full") = Math.Round(((quCajasLinea - quCajasFull) * BoxSize), 3).ToString

                        drOrderShipments(c)("equ_full") = Math.Round((quCajasFull * BoxSize), 3).ToString

                    End If

                    drOrderShipments(c).AcceptChanges()

                    ' The whole part is copied to the result before the row is deleted from the
                    ' working table.
                    dtOrderShipmentOrderFulles.ImportRow(drOrderShipments(c))
                    dtOrderShipmentOrderFulles.AcceptChanges()

                    drOrderShipments(c).Delete()
                    drOrderShipments(c).AcceptChanges()

                    ' The leftover copy joins the working table, so the restarted scan examines it
                    ' too.
                    dtJalreRiaOrderShipmentFilesLines.Rows.Add(localEquFullSplit)
                    dtJalreRiaOrderShipmentFilesLines.AcceptChanges()

                    pos = drOrderShipments.Length - 1
                    ' c = -1 makes Next continue at 0 against the fresh selection.
                    c = -1

                    drOrderShipments = dtJalreRiaOrderShipmentFilesLines.Select("comercia = '" & Customer.ToString() & "' AND tipcaja='" & BoxType.Trim() & "'")

                Else

                    ' A row whose ncajas match its whole part exactly moves unchanged; rows with
                    ' more computed than actual ncajas stay for the later passes.
                    If quCajasFull = quCajasLinea And quCajasFull > 0 Then
                        dtOrderShipmentOrderFulles.ImportRow(drOrderShipments(c))

                        drOrderShipments(c).Delete()
                        drOrderShipments(c).AcceptChanges()
                        drOrderShipments = dtJalreRiaOrderShipmentFilesLines.Select("comercia = '" & Customer.ToString() & "' AND tipcaja='" & BoxType.Trim() & "'")
                        pos = drOrderShipments.Length - 1
                        c = -1

                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Tries to move one run of rows that makes a unit and returns True at the first success. With
    ''' an even EquivalentBox, a row with a fraction is paired with the first later row whose
    ''' equ_full equals one minus that fraction, e.g. 0.625 with 0.375. Otherwise only TipCaja R
    ''' rows count: equ_full values rounded to two places are summed from a row over later R rows
    ''' until the sum is 1, 0.99 or 0.999; three rows of 0.333 give 0.99.
    ''' </summary>
    Private Function GetFullesDecimal(ByRef dtOrderShipmentOrderFulles As DataTable, _
        ByRef dtJalreRiaOrderShipmentFilesLines As DataTable, ByVal drOrderShipments As DataRow(), _
        ByVal Customer As String, ByVal BoxSize As Decimal, ByVal BoxType As String, ByVal EquivalentBox As Integer) As Boolean

        Dim pos As Integer
        Dim cantCajas As Integer
        Dim flor As String
        Dim add_Equ As Decimal
        Dim positions_Shipments As New List(Of Integer)
        Dim commoditys As New List(Of String)
        Dim dicEqAdd As New Dictionary(Of String, Decimal)

        pos = drOrderShipments.Length - 1

        For c As Integer = 0 To pos

            If c > pos Then
                Exit For
            End If

            ' Rows with ncajas of 0 or less take the Else branch even under an even EquivalentBox.
            If EquivalentBox Mod 2 = 0 And CInt(drOrderShipments(c)("ncajas")) > 0 Then
                Dim fractionFul As Decimal
                ' Getting fraction

                If (CDec(drOrderShipments(c)("equ_full").ToString) - Int(CDec(drOrderShipments(c)("equ_full").ToString))) = 0 Then

                    fractionFul = 0

                Else

                    fractionFul = (CDec(drOrderShipments(c)("equ_full").ToString) - Int(CDec(drOrderShipments(c)("equ_full").ToString)))


                End If

                If fractionFul > 0 And (c + 1) <= drOrderShipments.Length Then
                    Dim equFullNew As Decimal
                    'inner_loop.
                    For j As Integer = (c + 1) To pos
                        equFullNew = CDec(drOrderShipments(j)("equ_full").ToString)

                        ' The test is exact and uses the later row's full value, not its fraction,
                        ' so 0.375 matches a fraction of 0.625 but 1.375 does not.
                        If fractionFul + equFullNew = 1 Then

                            dtOrderShipmentOrderFulles.ImportRow(drOrderShipments(j))
                            dtOrderShipmentOrderFulles.ImportRow(drOrderShipments(c))
                            flor = drOrderShipments(c)("flor").ToString
                            drOrderShipments(c).Delete()
                            drOrderShipments(c).AcceptChanges()

                            drOrderShipments(j).Delete()
                            drOrderShipments(j).AcceptChanges()

                            pos = drOrderShipments.Length - 1

                            c = -1
                            j = 0
                            ' Returning at once leaves deleted rows in drOrderShipments; every
                            ' caller selects its rows again at the start of its next case.
                            Return True

                        End If
                    Next
                End If

            Else

                ' The run is rebuilt from scratch for each starting row.
                positions_Shipments.Clear()

                'Decimal control variable.
                add_Equ = 0


                ' Only R rows take part in the sum; other rows under an odd EquivalentBox are left
                ' for the later passes.
                If drOrderShipments(c)("TipCaja").ToString() = "R" Then
                    'Adding the first it.

                    positions_Shipments.Add(c)
                    cantCajas += CDec(drOrderShipments(c)("ncajas").ToString())

                    If (c + 1) <= drOrderShipments.Length Then
                        ' Roundning new value on decimals
                        add_Equ += Math.Round(drOrderShipments(c)("equ_full"), 2)
                        'inner_loop.
                        For j As Integer = (c + 1) To pos

                            If drOrderShipments(j)("TipCaja").ToString() = "R" Then

                                add_Equ += Math.Round(drOrderShipments(j)("equ_full"), 2)

                                positions_Shipments.Add(j)

                                ' Rounding each term to two places lets three 0.333 rows reach
                                ' 0.99, which this test accepts; those rows are then stored with
                                ' equ_full rounded to two places.
                                If add_Equ = 1 Or add_Equ = 0.99 Or add_Equ = 0.999 Then


                                    For Each index As Integer In positions_Shipments

                                        drOrderShipments(index)("equ_full") = Math.Round(drOrderShipments(index)("equ_full"), 2).ToString()

                                        dtOrderShipmentOrderFulles.ImportRow(drOrderShipments(index))

                                        drOrderShipments(index).Delete()
                                        drOrderShipments(index).AcceptChanges()

                                    Next

                                    pos = drOrderShipments.Length - 1

                                    c = -1
                                    j = 0

                                    Return True
                                End If

                            End If

                        Next
                    End If

                End If
            End If

        Next

        ' No run made a unit, and no row was changed.
        Return False

    End Function

    ''' <summary>
    ''' Under the first filter that yields one, finds a row of this comercia with equ_full equal to
    ''' SearchFull and cuts it in two: a new row of SearchFull − 0.125 × ValueSplit, the found row
    ''' keeping 0.125 × ValueSplit, with ncajas split by FullEquivalent of its box code. Example:
    ''' 0.625 with ValueSplit 1 and 5 ncajas under FullEquivalent 8 gives a new 0.5 row of 4 and
    ''' leaves 0.125 with 1.
    ''' </summary>
    Private Function GetSplitDecimal(ByRef dtOrderShipmentOrderFulles As DataTable, _
        ByRef dtJalreRiaOrderShipmentFilesLines As DataTable, ByVal dr As DataRow, ByVal Customer As String, _
        ByVal SearchFull As Decimal, ByVal ListSelectFilters As List(Of String), ByVal EquivalentBox As Integer, _
        ByVal dtBoxeSizes As DataTable, ByVal FractionMinimum As Decimal, ByVal ValueSplit As Decimal) As Boolean

        Dim pos As Integer
        Dim drBoxeSize As DataRow()
        Dim positions_Shipments As New List(Of Integer)
        Dim commoditys As New List(Of String)
        Dim dicEqAdd As New Dictionary(Of String, Decimal)
        Dim codcaja = ""
        Dim tipCaja = ""
        Dim Flor = ""
        Dim drLines As DataRow()
        Dim fillingSearch As String
        Dim pos1, pos2 As Integer
        Dim Equis As List(Of Decimal)
        Dim drOrderShipmentNew As DataRow
        Dim boxNew As Decimal

        Equis = New List(Of Decimal)
        Dim positionsShipment As New List(Of Integer)

        fillingSearch = ""

        'Definiendo las lineas que cumplan las condiciones
        For Each selectFilter As String In ListSelectFilters

            ' Filter values come from dr, the row the caller is scanning, not from the row that
            ' will be split.
            codcaja = dr("CodCaja").ToString().Trim()
            tipCaja = dr("TipCaja").ToString().Trim()
            Flor = dr("Flor").ToString().Trim()
            drBoxeSize = dtBoxeSizes.Select("BoxSizeCode ='" & tipCaja & "'")
            EquivalentBox = drBoxeSize(0)("FullEquivalent")

            fillingSearch = selectFilter.Replace("<comercia>", Customer).Replace("<CodCaja>", codcaja).Replace("<TipCaja>", tipCaja).Replace("<Flor>", Flor)

            ' SearchFull is formatted with the invariant culture so the decimal separator in the
            ' filter is always a dot; the sort decides which matching row comes first.
            drLines = dtJalreRiaOrderShipmentFilesLines.Select(fillingSearch & " AND equ_full = " & SearchFull.ToString(System.Globalization.CultureInfo.InvariantCulture) & "", _
                   "Comercia, vuelo, Cliente, Sopo, Tipcaja, Codcaja, Equ_full ASC")

            If drLines.Length > 0 Then

                pos1 = drLines.Length - 1
                pos2 = drLines.Length - 1

                drOrderShipmentNew = dtJalreRiaOrderShipmentFilesLines.NewRow()
                ' pos is never assigned in this method, so it is 0 and the first row in that order
                ' is the one split; the new row starts as its full copy.
                drOrderShipmentNew.ItemArray = drLines(pos).ItemArray

                'Trayendo la cantidad de full por bloque y calculando lo que se va a dividir.
                drBoxeSize = dtBoxeSizes.Select("BoxSizeCode ='" + drOrderShipmentNew("TipCaja") + "'")
                boxNew = drBoxeSize(0)("FullEquivalent")

                ' A FullEquivalent of 3 ignores ValueSplit: both rows get equ_full 0.333 and
                ' ncajas 1.
                If boxNew = 3 Then

                    Equis.Add(0.333)
                    Equis.Add(0.333)
                    positionsShipment.Add(1)
                    positionsShipment.Add(1)

                    If positionsShipment(0) > 0 And positionsShipment(1) > 0 Then
                        drOrderShipmentNew("equ_full") = 0.333
                        drLines(pos)("equ_full") = 0.333

                        drOrderShipmentNew("ncajas") = 1
                        drLines(pos)("ncajas") = 1

                        If drOrderShipmentNew("ncajas") > 0 And drLines(pos)("ncajas") > 0 Then
                            dtJalreRiaOrderShipmentFilesLines.Rows.Add(drOrderShipmentNew)
                            dtJalreRiaOrderShipmentFilesLines.AcceptChanges()
                        Else
                            Return False
                        End If

                        Return True
                    End If

                Else

                    Equis.Add(drOrderShipmentNew("equ_full") - (FractionMinimum * ValueSplit))
                    Equis.Add(drLines(pos)("equ_full") - drOrderShipmentNew("equ_full"))

                    ' The new row's ncajas is its equ_full times FullEquivalent, rounded into a
                    ' list of Integer, and the old row keeps the rest; both must be positive or
                    ' this filter is passed over and the next one tried.
                    positionsShipment.Add(Equis(0) * boxNew)
                    positionsShipment.Add(drLines(pos)("ncajas") - positionsShipment(0))

                    If positionsShipment(0) > 0 And positionsShipment(1) > 0 Then

                        drOrderShipmentNew("equ_full") = drOrderShipmentNew("equ_full") - (FractionMinimum * ValueSplit)

                        ' Computed after the new row's value is set, so the found row ends with
                        ' exactly 0.125 × ValueSplit.
                        drLines(pos)("equ_full") = drLines(pos)("equ_full") - drOrderShipmentNew("equ_full")

                        drOrderShipmentNew("ncajas") = drOrderShipmentNew("equ_full") * boxNew
                        drLines(pos)("ncajas") = drLines(pos)("ncajas") - drOrderShipmentNew("ncajas")

                        If drOrderShipmentNew("ncajas") > 0 And drLines(pos)("ncajas") > 0 Then

                            ' Only the new row is added; the found row was changed in place, so
                            ' callers holding an earlier selection still see it, with its new
                            ' values.
                            dtJalreRiaOrderShipmentFilesLines.Rows.Add(drOrderShipmentNew)
                            dtJalreRiaOrderShipmentFilesLines.AcceptChanges()

                        Else
                            Return False
                        End If

                        Return True

                    End If

                End If

            End If

        Next

        ' No filter produced a row of SearchFull that could be cut into two positive parts.
        Return False

    End Function

    ''' <summary>
    ''' Cuts the first row of SearchFull found under the filters into three new rows of SearchFull
    ''' minus six, five and three times FractionMinimum, and deletes the original. With 0.125 the
    ''' offsets add to 14 × 0.125 = 1.75, so the parts sum to the original only for 0.875, the value
    ''' both callers pass, giving 0.125, 0.25 and 0.5. Each part's ncajas is its equ_full times
    ''' FullEquivalent of dr's box code: 1, 2 and 4 under FullEquivalent 8.
    ''' </summary>
    Private Function GetSplitDecimal(ByRef dtOrderShipmentOrderFulles As DataTable, _
        ByRef dtJalreRiaOrderShipmentFilesLines As DataTable, ByVal dr As DataRow, ByVal Customer As String, _
        ByVal SearchFull As Decimal, ByVal ListSelectFilters As List(Of String), ByVal EquivalentBox As Integer, _
        ByVal dtBoxeSizes As DataTable, ByVal FractionMinimum As Decimal) As Boolean

        Dim pos As Integer
        Dim drBoxeSize As DataRow()
        Dim drOrderShipmentNew As DataRow
        Dim positions_Shipments As New List(Of Integer)
        Dim commoditys As New List(Of String)
        Dim dicEqAdd As New Dictionary(Of String, Decimal)
        Dim codcaja = ""
        Dim tipCaja = ""
        Dim Flor = ""
        Dim drLines As DataRow()
        Dim fillingSearch As String
        Dim pos1, pos2 As Integer
        Dim cantidadFullOriginal As Decimal

        fillingSearch = ""

        cantidadFullOriginal = 0
        pos1 = 0

        'Definiendo las lineas que cumplan las condiciones
        For Each selectFilter As String In ListSelectFilters

            codcaja = dr("CodCaja").ToString().Trim()
            tipCaja = dr("TipCaja").ToString().Trim()
            Flor = dr("Flor").ToString().Trim()

            drBoxeSize = dtBoxeSizes.Select("BoxSizeCode ='" & tipCaja & "'")
            EquivalentBox = drBoxeSize(0)("FullEquivalent")

            fillingSearch = selectFilter.Replace("<comercia>", Customer).Replace("<CodCaja>", codcaja).Replace("<TipCaja>", tipCaja).Replace("<Flor>", Flor)

            drLines = dtJalreRiaOrderShipmentFilesLines.Select(fillingSearch & " AND equ_full = " & SearchFull.ToString(System.Globalization.CultureInfo.InvariantCulture) & "", _
                   "Comercia, vuelo, Cliente, Sopo, Tipcaja, Codcaja, Equ_full ASC")

            If drLines.Length > 0 Then

                pos1 = drLines.Length - 1
                pos2 = drLines.Length - 1

                drOrderShipmentNew = dtJalreRiaOrderShipmentFilesLines.NewRow()
                ' pos is never assigned, so the first row in the sort order is the one cut.
                drOrderShipmentNew.ItemArray = drLines(pos).ItemArray

                cantidadFullOriginal = drOrderShipmentNew("equ_full")
                drOrderShipmentNew("equ_full") = drOrderShipmentNew("equ_full") - (FractionMinimum * 6)
                drOrderShipmentNew("ncajas") = drOrderShipmentNew("equ_full") * EquivalentBox
                'agregando el primero al Datatable.
                dtJalreRiaOrderShipmentFilesLines.Rows.Add(drOrderShipmentNew)

                'ingresando el segunda linea.
                drOrderShipmentNew = dtJalreRiaOrderShipmentFilesLines.NewRow()
                drOrderShipmentNew.ItemArray = drLines(pos).ItemArray
                drOrderShipmentNew("equ_full") = drOrderShipmentNew("equ_full") - (FractionMinimum * 5)
                drOrderShipmentNew("ncajas") = drOrderShipmentNew("equ_full") * EquivalentBox
                dtJalreRiaOrderShipmentFilesLines.Rows.Add(drOrderShipmentNew)

                'ingresando la tercera linea.
                drOrderShipmentNew = dtJalreRiaOrderShipmentFilesLines.NewRow()
                drOrderShipmentNew.ItemArray = drLines(pos).ItemArray
                drOrderShipmentNew("equ_full") = drOrderShipmentNew("equ_full") - (FractionMinimum * 3)
                drOrderShipmentNew("ncajas") = drOrderShipmentNew("equ_full") * EquivalentBox
                dtJalreRiaOrderShipmentFilesLines.Rows.Add(drOrderShipmentNew)

                ' The original is removed after its three copies are in the table; AcceptChanges
                ' makes the deletion final and the added rows Unchanged.
                drLines(pos).Delete()
                drLines(pos).AcceptChanges()

                dtJalreRiaOrderShipmentFilesLines.AcceptChanges()

                fillingSearch = selectFilter.Replace("<comercia>", Customer).Replace("<CodCaja>", codcaja).Replace("<TipCaja>", tipCaja).Replace("<Flor>", Flor)

                drLines = dtJalreRiaOrderShipmentFilesLines.Select(fillingSearch & " AND equ_full = " & SearchFull.ToString(System.Globalization.CultureInfo.InvariantCulture) & "", _
                   "Comercia, vuelo, Cliente, Sopo, Tipcaja, Codcaja, Equ_full ASC")


                ' Returns at the first filter that found a row; later filters are not tried.
                Return True
            End If

        Next

        Return False

    End Function

    Private Sub GetFullesCouples(ByRef dtOrderShipmentOrderFulles As DataTable, _
        ByRef dtJalreRiaOrderShipmentFilesLines As DataTable, ByVal drOrderShipments As DataRow(), _
        ByVal Customer As String, ByVal BoxSize As Decimal, ByVal BoxType As String, ByVal EquivalentBox As Integer)

        Dim pos As Integer
        Dim flor As String
        Dim positions_Shipments As New List(Of Integer)
        Dim commoditys As New List(Of String)
        Dim dicEqAdd As New Dictionary(Of String, Decimal)

        pos = drOrderShipments.Length - 1

        For c As Integer = 0 To drOrderShipments.Length - 1

            If c > drOrderShipments.Length - 1 Then
                Exit For
            End If

            If EquivalentBox Mod 2 = 0 And CInt(drOrderShipments(c)("ncajas")) > 0 Then
                Dim fractionFul As Decimal
                ' Getting fraction

                If (CDec(drOrderShipments(c)("equ_full").ToString) - Int(CDec(drOrderShipments(c)("equ_full").ToString))) = 0 Then
                    fractionFul = 0
                Else
                    fractionFul = (CDec(drOrderShipments(c)("equ_full").ToString) - Int(CDec(drOrderShipments(c)("equ_full").ToString)))
                End If

                If fractionFul > 0 And (c + 1) <= drOrderShipments.Length Then
                    Dim equFullNew As Decimal

                    'inner_loop.
                    For j As Integer = (c + 1) To drOrderShipments.Length - 1
                        equFullNew = fractionFul + CDec(drOrderShipments(j)("equ_full").ToString)

                        If equFullNew - Int(equFullNew) = 0 Then

                            dtOrderShipmentOrderFulles.ImportRow(drOrderShipments(j))
                            dtOrderShipmentOrderFulles.ImportRow(drOrderShipments(c))
                            flor = drOrderShipments(c)("flor").ToString

                            drOrderShipments(c).Delete()
                            drOrderShipments(c).AcceptChanges()

                            drOrderShipments(j).Delete()
                            drOrderShipments(j).AcceptChanges()

                            If BoxType.Length = 1 Then
                                drOrderShipments = dtJalreRiaOrderShipmentFilesLines.Select("comercia = '" & Customer.ToString() & "' AND tipcaja='" & BoxType.Trim() & "'")
                            ElseIf BoxType.Length > 1 Then
                                drOrderShipments = dtJalreRiaOrderShipmentFilesLines.Select("comercia = '" & Customer.ToString() & "' AND Flor = '" & flor.ToString() & "' AND tipcaja IN (" & BoxType.Trim() & ")")
                            End If

                            pos = drOrderShipments.Length - 1
                            c = -1
                            j = 0

                            Exit For
                        End If
                    Next

                Else

                    dtOrderShipmentOrderFulles.ImportRow(drOrderShipments(c))
                    flor = drOrderShipments(c)("flor").ToString
                    drOrderShipments(c).Delete()
                    drOrderShipments(c).AcceptChanges()

                    'ver si hay la misma flor antes de moverme hacia otros lados.
                    If BoxType.Length = 1 Then

                        drOrderShipments = dtJalreRiaOrderShipmentFilesLines.Select("comercia = '" & Customer.ToString() & "' AND tipcaja='" & BoxType.Trim() & "'")
                    ElseIf BoxType.Length > 1 Then
                        drOrderShipments = dtJalreRiaOrderShipmentFilesLines.Select("comercia = '" & Customer.ToString() & "' AND Flor = '" & flor.ToString() & "' AND tipcaja IN (" & BoxType.Trim() & ")")
                    End If

                    pos = drOrderShipments.Length - 1
                    c = -1
                End If

            Else

                Dim objUpdate As DataRow()
                Dim boxNumb As Integer

                boxNumb = drOrderShipments(c)("ncajas").ToString()

                If boxNumb > 0 And boxNumb Mod EquivalentBox = 0 Then

                    flor = drOrderShipments(c)("flor").ToString
                    drOrderShipments(c)("equ_full") = Math.Round((drOrderShipments(c)("equ_full")), 3).ToString

                    dtOrderShipmentOrderFulles.ImportRow(drOrderShipments(c))
                    drOrderShipments(c).Delete()
                    drOrderShipments(c).AcceptChanges()

                    If BoxType.Length = 1 Then
                        drOrderShipments = dtJalreRiaOrderShipmentFilesLines.Select("comercia = '" & Customer.ToString() & "' AND tipcaja='" & BoxType.Trim() & "'")
                    ElseIf BoxType.Length > 1 Then
                        drOrderShipments = dtJalreRiaOrderShipmentFilesLines.Select("comercia = '" & Customer.ToString() & "' AND Flor = '" & flor & "' AND tipcaja IN (" & BoxType.Trim() & ")")
                    End If

                    pos = drOrderShipments.Length - 1
                    c = -1

                ElseIf boxNumb > 0 And (c + 1) <= drOrderShipments.Length Then

                    'Next we have to verify with the next boxes.

                    For i As Integer = (c + 1) To pos
                        If (boxNumb + CInt(drOrderShipments(i)("ncajas").ToString())) Mod EquivalentBox = 0 Then

                            drOrderShipments(c)("equ_full") = Math.Round((drOrderShipments(c)("equ_full")), 3).ToString
                            drOrderShipments(i)("equ_full") = Math.Round((drOrderShipments(i)("equ_full")), 3).ToString

                            dtOrderShipmentOrderFulles.ImportRow(drOrderShipments(i))
                            dtOrderShipmentOrderFulles.ImportRow(drOrderShipments(c))

                            flor = drOrderShipments(c)("flor").ToString
                            drOrderShipments(c).Delete()
                            drOrderShipments(c).AcceptChanges()

                            drOrderShipments(i).Delete()
                            drOrderShipments(i).AcceptChanges()

                            If BoxType.Length = 1 Then
                                drOrderShipments = dtJalreRiaOrderShipmentFilesLines.Select("comercia = '" & Customer.ToString() & "' AND tipcaja='" & BoxType.Trim() & "'")
                            ElseIf BoxType.Length > 1 Then
                                drOrderShipments = dtJalreRiaOrderShipmentFilesLines.Select("comercia = '" & Customer.ToString() & "' AND Flor = '" & flor.ToString & "' AND tipcaja IN (" & BoxType.Trim() & ")")
                            End If

                            pos = drOrderShipments.Length - 1
                            c = -1
                            i = 0

                            Exit For
                        End If


                    Next

                ElseIf boxNumb > 0 And boxNumb Mod EquivalentBox = 0 Then

                    flor = drOrderShipments(c)("flor").ToString
                    drOrderShipments(c)("equ_full") = Math.Round((drOrderShipments(c)("equ_full")), 3).ToString

                    dtOrderShipmentOrderFulles.ImportRow(drOrderShipments(c))
                    drOrderShipments(c).Delete()
                    drOrderShipments(c).AcceptChanges()

                    If BoxType.Length = 1 Then
                        drOrderShipments = dtJalreRiaOrderShipmentFilesLines.Select("comercia = '" & Customer.ToString() & "' AND tipcaja='" & BoxType.Trim() & "'")
                    ElseIf BoxType.Length > 1 Then
                        drOrderShipments = dtJalreRiaOrderShipmentFilesLines.Select("comercia = '" & Customer.ToString() & "' AND Flor = '" & flor & "' AND tipcaja IN (" & BoxType.Trim() & ")")
                    End If

                    pos = drOrderShipments.Length - 1
                    c = -1

                End If

            End If

        Next

    End Sub

    ''' <summary>
    ''' Moves runs of rows that make a unit from the given selection to the result, restarting on a
    ''' fresh selection after each move. With an even EquivalentBox and positive ncajas, a row
    ''' without a fraction moves alone, and a row with one moves with the following rows of positive
    ''' ncajas whose equ_full first brings the sum to exactly 1, e.g. 1.25 with 0.5 and 0.25.
    ''' Otherwise R rows move once the ncajas summed from a row reach a multiple of EquivalentBox.
    ''' </summary>
    Private Sub GetFullesOneToOne(ByRef dtOrderShipmentOrderFulles As DataTable, _
            ByRef dtJalreRiaOrderShipmentFilesLines As DataTable, ByVal drOrderShipments As DataRow(), _
            ByVal Customer As String, ByVal BoxSize As Decimal, ByVal BoxType As String, ByVal EquivalentBox As Integer)

        Dim boxNumb As Integer
        Dim pos As Integer
        Dim flor As String
        Dim add_Equ As Decimal
        Dim positions_Shipments As New List(Of Integer)
        Dim commoditys As New List(Of String)
        Dim dicEqAdd As New Dictionary(Of String, Decimal)
        Dim fractionFul As Decimal

        pos = drOrderShipments.Length - 1

        'Loop de completar full
        For c As Integer = 0 To pos

            If c > pos Then
                Exit For
            End If
            positions_Shipments.Clear()
            add_Equ = 0

            ' A row with a zero fraction, such as 2.0, goes to the Else below and is moved alone.
            If EquivalentBox Mod 2 = 0 And CInt(drOrderShipments(c)("ncajas")) > 0 Then
                ' Getting fraction

                If (CDec(drOrderShipments(c)("equ_full").ToString) - Int(CDec(drOrderShipments(c)("equ_full").ToString))) = 0 Then
                    fractionFul = 0
                Else
                    fractionFul = (CDec(drOrderShipments(c)("equ_full").ToString) - Int(CDec(drOrderShipments(c)("equ_full").ToString)))
                End If

                positions_Shipments.Add(c)

                If fractionFul > 0 And (c + 1) <= drOrderShipments.Length Then

                    'inner_loop.
                    For j As Integer = (c + 1) To pos

                        If CInt(drOrderShipments(j)("ncajas")) > 0 Then
                            add_Equ += CDec(drOrderShipments(j)("equ_full").ToString)
                            positions_Shipments.Add(j)

                            ' Exact test on the running total; if later rows pass 1 without
                            ' hitting it, the row stays.
                            If fractionFul + add_Equ = 1 Then

                                flor = drOrderShipments(c)("flor").ToString

                                For Each index As Integer In positions_Shipments

                                    dtOrderShipmentOrderFulles.ImportRow(drOrderShipments(index))

                                    drOrderShipments(index).Delete()
                                    drOrderShipments(index).AcceptChanges()
                                Next

                                ' A one-character BoxType reselects by comercia and tipcaja; the
                                ' quoted list from GetOrderByFullesDt reselects by comercia, the
                                ' moved row's Flor and tipcaja IN the list, so the rest of this
                                ' call only sees rows of that Flor.
                                If BoxType.Length = 1 Then
                                    drOrderShipments = dtJalreRiaOrderShipmentFilesLines.Select("comercia = '" & Customer.ToString() & "' AND tipcaja='" & BoxType.Trim() & "'")
                                Else
                                    drOrderShipments = dtJalreRiaOrderShipmentFilesLines.Select("comercia = '" & Customer.ToString() & "' AND Flor = '" & flor.ToString() & "' AND tipcaja IN (" & BoxType.Trim() & ")")
                                End If

                                pos = drOrderShipments.Length - 1
                                ' c = -1 and Exit For restart the outer loop at row 0 of the new
                                ' selection.
                                c = -1
                                j = 0

                                Exit For

                            End If
                        End If
                    Next

                Else

                    ' With no fraction the row already stands as a whole unit by itself.
                    flor = drOrderShipments(c)("flor").ToString
                    dtOrderShipmentOrderFulles.ImportRow(drOrderShipments(c))
                    drOrderShipments(c).Delete()
                    drOrderShipments(c).AcceptChanges()

                    'ver si hay la misma flor antes de moverme hacia otros lados.
                    If BoxType.Length = 1 Then
                        drOrderShipments = dtJalreRiaOrderShipmentFilesLines.Select("comercia = '" & Customer.ToString() & "' AND tipcaja='" & BoxType.Trim() & "'")
                    Else
                        drOrderShipments = dtJalreRiaOrderShipmentFilesLines.Select("comercia = '" & Customer.ToString() & "' AND Flor = '" & flor.ToString() & "' AND tipcaja IN (" & BoxType.Trim() & ")")
                    End If

                    pos = drOrderShipments.Length - 1

                    c = -1
                End If

            ElseIf drOrderShipments(c)("tipcaja").ToString() = "R" Then

                ' Example with EquivalentBox 3: ncajas 1, 1 and 1 sum to 2, then 3, so all three
                ' rows move. The sum is tested only after a later row is added, so a row is moved
                ' by this rule only as part of a run, and the last row alone is not.
                boxNumb = drOrderShipments(c)("ncajas").ToString()
                positions_Shipments.Add(c)

                If boxNumb > 0 And (c + 1) <= drOrderShipments.Length Then

                    For j As Integer = (c + 1) To pos

                        boxNumb += CDec(drOrderShipments(j)("ncajas").ToString())
                        positions_Shipments.Add(j)

                        If boxNumb Mod EquivalentBox = 0 Then


                            flor = drOrderShipments(c)("flor").ToString

                            ' Only the first row of the run is rounded to two places before the
                            ' rows are copied; the others keep their values.
                            drOrderShipments(c)("equ_full") = Math.Round((drOrderShipments(c)("equ_full")), 2).ToString

                            For Each index As Integer In positions_Shipments

                                dtOrderShipmentOrderFulles.ImportRow(drOrderShipments(index))
                                drOrderShipments(index).Delete()
                                drOrderShipments(index).AcceptChanges()
                            Next

                            If BoxType.Length = 1 Then
                                drOrderShipments = dtJalreRiaOrderShipmentFilesLines.Select("comercia = '" & Customer.ToString() & "' AND tipcaja='" & BoxType.Trim() & "'")
                            Else
                                drOrderShipments = dtJalreRiaOrderShipmentFilesLines.Select("comercia = '" & Customer.ToString() & "' AND Flor = '" & flor.ToString() & "' AND tipcaja IN (" & BoxType.Trim() & ")")
                            End If

                            pos = drOrderShipments.Length - 1

                            c = -1
                            j = 0

                            Exit For
                        End If


                    Next

                ElseIf CInt(drOrderShipments(c)("ncajas")) > 0 Then

                    flor = drOrderShipments(c)("flor").ToString
                    drOrderShipments(c)("equ_full") = Math.Round((drOrderShipments(c)("equ_full")), 2).ToString
                    dtOrderShipmentOrderFulles.ImportRow(drOrderShipments(c))
                    drOrderShipments(c).Delete()
                    drOrderShipments(c).AcceptChanges()

                    If BoxType.Length = 1 Then
                        drOrderShipments = dtJalreRiaOrderShipmentFilesLines.Select("comercia = '" & Customer.ToString() & "' AND tipcaja='" & BoxType.Trim() & "'")
                    Else
                        drOrderShipments = dtJalreRiaOrderShipmentFilesLines.Select("comercia = '" & Customer.ToString() & "' AND Flor = '" & flor.ToString() & "' AND tipcaja IN (" & BoxType.Trim() & ")")
                    End If

                    pos = drOrderShipments.Length - 1

                    c = -1

                End If

            End If

        Next

    End Sub

    Private Sub GetSplitFulles(ByRef dtOrderShipmentOrderFulles As DataTable, _
            ByRef dtJalreRiaOrderShipmentFilesLines As DataTable, ByVal drOrderShipments As DataRow, _
            ByVal drOrderShipmentsByFlor As DataRow(), ByVal Customer As String, ByVal BoxSize As Decimal, _
            ByVal BoxType As String, ByVal EquivalentBox As Integer)

        Dim pos As Integer
        Dim flor As String
        Dim positions_Shipments As New List(Of Integer)
        Dim commoditys As New List(Of String)
        Dim dicEqAdd As New Dictionary(Of String, Decimal)
        Dim quCajasLinea As Integer
        Dim localEquFullSplit As DataRow
        Dim valueNew As Decimal
        Dim equFullNew As Decimal

        pos = drOrderShipmentsByFlor.Length - 1


        For c As Integer = 0 To drOrderShipmentsByFlor.Length - 1

            If c > drOrderShipmentsByFlor.Length - 1 Then
                Exit For
            End If

            If EquivalentBox Mod 2 = 0 Then

                valueNew = drOrderShipments("equ_full").ToString()

                If valueNew > 0 And (c + 1) <= drOrderShipmentsByFlor.Length Then

                    'inner_loop.
                    For j As Integer = (c + 1) To drOrderShipmentsByFlor.Length - 1

                        equFullNew = valueNew + (CDec(drOrderShipmentsByFlor(j)("equ_full").ToString) - Int(CDec(drOrderShipmentsByFlor(j)("equ_full").ToString)))

                        If equFullNew = 1 Then

                            quCajasLinea = (CDec(drOrderShipmentsByFlor(j)("equ_full").ToString) - Int(CDec(drOrderShipmentsByFlor(j)("equ_full").ToString))) / BoxSize

                            localEquFullSplit = dtJalreRiaOrderShipmentFilesLines.NewRow()
                            localEquFullSplit.ItemArray = drOrderShipmentsByFlor(j).ItemArray

                            localEquFullSplit("ncajas") = quCajasLinea.ToString
                            localEquFullSplit("equ_full") = (quCajasLinea * BoxSize).ToString

                            dtOrderShipmentOrderFulles.ImportRow(drOrderShipments)

                            dtOrderShipmentOrderFulles.ImportRow(localEquFullSplit)
                            flor = drOrderShipments("flor").ToString

                            If BoxType.Length = 1 Then
                                drOrderShipmentsByFlor = dtJalreRiaOrderShipmentFilesLines.Select("comercia = '" & Customer.ToString() & "' AND tipcaja='" & BoxType.Trim() & "'")
                            ElseIf BoxType.Length > 1 Then

                                drOrderShipmentsByFlor = dtJalreRiaOrderShipmentFilesLines.Select("comercia = '" & Customer.ToString() & "' AND Flor = '" & flor.ToString() & "' AND tipcaja IN (" & BoxType.Trim() & ")")
                            End If

                            pos = drOrderShipmentsByFlor.Length - 1
                            c = -1
                            j = 0

                            Exit For
                        End If
                    Next
                End If

            Else

                quCajasLinea = drOrderShipments(c).Item("ncajas").ToString()

                If quCajasLinea Mod EquivalentBox = 0 And quCajasLinea > 0 Then
                    flor = drOrderShipments("flor").ToString
                    drOrderShipments(c).Item("equ_full") = Math.Round((drOrderShipments(c).Item("equ_full")), 3).ToString


                    dtOrderShipmentOrderFulles.ImportRow(drOrderShipments(c))
                    drOrderShipments.Delete()
                    drOrderShipments.AcceptChanges()

                    If BoxType.Length = 1 Then
                        drOrderShipmentsByFlor = dtJalreRiaOrderShipmentFilesLines.Select("comercia = '" & Customer.ToString() & "' AND tipcaja='" & BoxType.Trim() & "'")
                    ElseIf BoxType.Length > 1 Then
                        drOrderShipmentsByFlor = dtJalreRiaOrderShipmentFilesLines.Select("comercia = '" & Customer.ToString() & "' AND Flor = '" & flor & "' AND tipcaja IN (" & BoxType.Trim() & ")")
                    End If

                    pos = drOrderShipmentsByFlor.Length - 1
                    c = -1

                ElseIf quCajasLinea > 0 And (c + 1) <= drOrderShipmentsByFlor.Length Then

                    'Next we have to verify with the next boxes.

                    For j As Integer = (c + 1) To pos
                        If (quCajasLinea + CInt(drOrderShipmentsByFlor(j)("ncajas").ToString())) Mod EquivalentBox = 0 Then

                            drOrderShipmentsByFlor(j)("equ_full") = Math.Round((drOrderShipmentsByFlor(j)("equ_full")), 3).ToString
                            drOrderShipments("equ_full") = Math.Round((drOrderShipments("equ_full")), 3).ToString

                            dtOrderShipmentOrderFulles.ImportRow(drOrderShipmentsByFlor(j))
                            dtOrderShipmentOrderFulles.ImportRow(drOrderShipments)

                            flor = drOrderShipments("flor").ToString

                            drOrderShipments.Delete()
                            drOrderShipments.AcceptChanges()

                            drOrderShipmentsByFlor(j).Delete()
                            drOrderShipmentsByFlor(j).AcceptChanges()

                            If BoxType.Length = 1 Then
                                drOrderShipmentsByFlor = dtJalreRiaOrderShipmentFilesLines.Select("comercia = '" & Customer.ToString() & "' AND tipcaja='" & BoxType.Trim() & "'")
                            ElseIf BoxType.Length > 1 Then

                                drOrderShipmentsByFlor = dtJalreRiaOrderShipmentFilesLines.Select("comercia = '" & Customer.ToString() & "' AND Flor = '" & flor.ToString() & "' AND tipcaja IN (" & BoxType.Trim() & ")")
                            End If

                            pos = drOrderShipmentsByFlor.Length - 1

                            c = -1
                            j = 0

                            Exit For
                        End If


                    Next

                End If
            End If


        Next


    End Sub


    Private Function getdt(ByRef dtOrderShipmentOrderFulles As DataTable, ByRef dtJalreRiaOrderShipmentFilesLines As DataTable, _
        ByRef drSplitOrderShipments As DataRow(), ByRef drOrderShipment As DataRow) As Boolean

        Dim matchPotentials As List(Of Integer)
        Dim FractionPerBox As Decimal
        Dim equBreakValue As Integer
        Dim equNeed As Decimal
        Dim drSplitOrderShipmentsUpdate As DataRow
        Dim equ_fraction As Decimal
        Dim BoxesPerEqBox As Integer
        Dim ValPerFullNew As Decimal

        For i As Integer = 0 To drSplitOrderShipments.Length - 1

            equ_fraction = (CDec(drSplitOrderShipments(i)("equ_full").ToString) - Int(CDec(drSplitOrderShipments(i)("equ_full").ToString)))

            equNeed = (CDec(drOrderShipment("equ_full").ToString) - Int(CDec(drOrderShipment("equ_full").ToString)))

            If Not drSplitOrderShipments(i)("fechavue").ToString() = drOrderShipment("fechavue").ToString() Or _
                  Not drSplitOrderShipments(i)("vuelo").ToString() = drOrderShipment("vuelo").ToString() Or _
                  Not drSplitOrderShipments(i)("comercia").ToString() = drOrderShipment("comercia").ToString() Or _
                  Not drSplitOrderShipments(i)("sopo").ToString() = drOrderShipment("sopo").ToString() Then

                If equ_fraction + equNeed = 1 Then

                    dtOrderShipmentOrderFulles.ImportRow(drOrderShipment)
                    dtOrderShipmentOrderFulles.ImportRow(drSplitOrderShipments(i))
                    dtOrderShipmentOrderFulles.AcceptChanges()

                    drSplitOrderShipments(i).Delete()
                    drSplitOrderShipments(i).AcceptChanges()

                    drOrderShipment.Delete()
                    drOrderShipment.AcceptChanges()

                    drOrderShipment = Nothing

                    getdt = True

                    Exit For
                End If

            End If

        Next

        If drOrderShipment IsNot Nothing Then

            For i As Integer = 0 To drSplitOrderShipments.Length - 1

                equ_fraction = (CDec(drSplitOrderShipments(i)("equ_full").ToString) - Int(CDec(drSplitOrderShipments(i)("equ_full").ToString)))

                If (CDec(drOrderShipment("equ_full").ToString) - Int(CDec(drOrderShipment("equ_full").ToString))) = 0 Then
                    equNeed = CDec(drOrderShipment("equ_full").ToString)
                Else
                    equNeed = (CDec(drOrderShipment("equ_full").ToString) - Int(CDec(drOrderShipment("equ_full").ToString)))
                End If

                If equNeed < CDec(drSplitOrderShipments(i)("equ_full").ToString) Then

                    ValPerFullNew = 1 - equNeed

                    FractionPerBox = CDec(drSplitOrderShipments(i)("equ_full").ToString) / CDec(drSplitOrderShipments(i)("ncajas").ToString)
                    equBreakValue = (CDec(drSplitOrderShipments(i)("equ_full").ToString) - ValPerFullNew) / FractionPerBox

                    drSplitOrderShipmentsUpdate = dtJalreRiaOrderShipmentFilesLines.NewRow()
                    drSplitOrderShipmentsUpdate.ItemArray = drSplitOrderShipments(i).ItemArray

                    BoxesPerEqBox = drSplitOrderShipmentsUpdate("ncajas")

                    If equBreakValue > 0 And equBreakValue < BoxesPerEqBox Then

                        drSplitOrderShipmentsUpdate("ncajas") = equBreakValue.ToString
                        drSplitOrderShipmentsUpdate("equ_full") = (equBreakValue * FractionPerBox).ToString

                        drSplitOrderShipments(i)("ncajas") = (BoxesPerEqBox - equBreakValue).ToString
                        drSplitOrderShipments(i)("equ_full") = ((BoxesPerEqBox - equBreakValue) * FractionPerBox).ToString
                        drSplitOrderShipments(i).AcceptChanges()

                        'Pregunto si el restante resultante es entero sino, lo tomo como el fraccionar
                        If (((BoxesPerEqBox - equBreakValue) * FractionPerBox) - Int((BoxesPerEqBox - equBreakValue) * FractionPerBox)) = Int((BoxesPerEqBox - equBreakValue) * FractionPerBox) Then
                            dtOrderShipmentOrderFulles.ImportRow(drOrderShipment)
                            dtOrderShipmentOrderFulles.AcceptChanges()
                            dtOrderShipmentOrderFulles.ImportRow(drSplitOrderShipmentsUpdate)
                            dtOrderShipmentOrderFulles.AcceptChanges()
                            dtOrderShipmentOrderFulles.ImportRow(drSplitOrderShipments(i))
                            dtOrderShipmentOrderFulles.AcceptChanges()
                        Else
                            dtOrderShipmentOrderFulles.ImportRow(drOrderShipment)
                            dtOrderShipmentOrderFulles.AcceptChanges()
                            dtOrderShipmentOrderFulles.ImportRow(drSplitOrderShipments(i))
                            dtOrderShipmentOrderFulles.AcceptChanges()
                            'Es splitDecimal
                            dtJalreRiaOrderShipmentFilesLines.Rows.Add(drSplitOrderShipmentsUpdate)
                            dtJalreRiaOrderShipmentFilesLines.AcceptChanges()
                        End If

                        drSplitOrderShipments(i).Delete()
                        drSplitOrderShipments(i).AcceptChanges()

                        drOrderShipment.Delete()
                        drOrderShipment.AcceptChanges()

                        drOrderShipment = Nothing

                        getdt = True

                        Exit For

                    End If

                End If

            Next

        End If


    End Function

    Private Function RevomeItemArray(ByVal Rows As DataRow(), ByVal Indexs As List(Of Integer)) As DataRow()
        Dim i As Integer = 0
        Dim drRows As DataRow()
        Dim drRow As DataRow

        For i = 0 To Rows.Length
            If Not Indexs.Contains(i) Then
                drRow = Rows(i)
                drRows(i) = drRow
            End If

        Next

        Return drRows
    End Function

    ''' <summary>
    ''' Cleans five text fields before export: each is trimmed, every ¦ becomes a space and the
    ''' result is trimmed again, so " a¦b " becomes "a b". A DBNull value is written back as an
    ''' empty string, since DBNull's ToString is "".
    ''' </summary>
    Private Sub ClearJalreRiaShipmentLineUnusableData(ByRef dr As DataRow)

        Dim name As String = dr("nombre").ToString().Trim()
        Dim info1 As String = dr("infor1").ToString().Trim()
        Dim info2 As String = dr("infor2").ToString().Trim()
        Dim info3 As String = dr("infor3").ToString().Trim()
        Dim upc As String = dr("upc").ToString().Trim()

        name = name.Replace("¦", " ").Trim()
        dr("nombre") = name
        If name.Length = 0 Then
            dr("nombre") = ""
        End If

        info1 = info1.Replace("¦", " ").Trim()
        dr("infor1") = info1
        If info1.Length = 0 Then
            dr("infor1") = ""
        End If

        info2 = info2.Replace("¦", " ").Trim()
        dr("infor2") = info2
        If info2.Length = 0 Then
            dr("infor2") = ""
        End If

        info3 = info3.Replace("¦", " ").Trim()
        dr("infor3") = info3
        If info3.Length = 0 Then
            dr("infor3") = ""
        End If


        upc = upc.Replace("¦", " ").Trim()
        dr("upc") = upc
        If upc.Length = 0 Then
            dr("upc") = ""
        End If

        ' Leaves the row Unchanged, the state that ImportRow carries into the export table.
        dr.AcceptChanges()

    End Sub

    ''' <summary>
    ''' Builds the empty export table from the qryJalreRiaOrderShipments structure, with fixed
    ''' column types and text lengths.
    ''' </summary>
    Private Function GetJalreRiaOrderShipmentLinesDataTableStructure() As DataTable

        ' Only the column set of qryJalreRiaOrderShipments is used; its types are overridden
        ' below.
        Dim dataManagerShipping As New DataManagerShipping(_JalriNoConnString)
        Dim dtJalreRiaOrderShipmentLines As New DataTable

        dtJalreRiaOrderShipmentLines = dataManagerShipping.GetDataTableStructure _
            ("qryJalreRiaOrderShipments")

        ' Dropped so ImportRow leaves OrderShipmentId out of the export table.
        dtJalreRiaOrderShipmentLines.Columns.Remove("OrderShipmentId")

        ' Changing DataType is only allowed while a column holds no data, so every type is set on
        ' the fresh structure before any ImportRow fills it. ImportRow then converts incoming
        ' values to these types, and a value that cannot convert makes the import throw.
        dtJalreRiaOrderShipmentLines.Columns("comercia").DataType = Type.GetType("System.String")
        dtJalreRiaOrderShipmentLines.Columns("tipodoc").DataType = Type.GetType("System.String")
        dtJalreRiaOrderShipmentLines.Columns("fecha").DataType = Type.GetType("System.DateTime")
        dtJalreRiaOrderShipmentLines.Columns("tiempo").DataType = Type.GetType("System.String")
        dtJalreRiaOrderShipmentLines.Columns("sopo").DataType = Type.GetType("System.String")
        dtJalreRiaOrderShipmentLines.Columns("item").DataType = Type.GetType("System.String")
        dtJalreRiaOrderShipmentLines.Columns("fechaini").DataType = Type.GetType("System.DateTime")
        dtJalreRiaOrderShipmentLines.Columns("created").DataType = Type.GetType("System.DateTime")
        dtJalreRiaOrderShipmentLines.Columns("tcreated").DataType = Type.GetType("System.String")
        dtJalreRiaOrderShipmentLines.Columns("fechamodi").DataType = Type.GetType("System.DateTime")
        dtJalreRiaOrderShipmentLines.Columns("tfechamodi").DataType = Type.GetType("System.String")
        dtJalreRiaOrderShipmentLines.Columns("modificate").DataType = Type.GetType("System.DateTime")
        dtJalreRiaOrderShipmentLines.Columns("tmodificat").DataType = Type.GetType("System.String")
        dtJalreRiaOrderShipmentLines.Columns("fechapre").DataType = Type.GetType("System.String")
        dtJalreRiaOrderShipmentLines.Columns("duedate").DataType = Type.GetType("System.DateTime")
        dtJalreRiaOrderShipmentLines.Columns("tduedate").DataType = Type.GetType("System.String")
        dtJalreRiaOrderShipmentLines.Columns("fechafin").DataType = Type.GetType("System.DateTime")
        dtJalreRiaOrderShipmentLines.Columns("diamia").DataType = Type.GetType("System.Int32")
        dtJalreRiaOrderShipmentLines.Columns("cliente").DataType = Type.GetType("System.String")
        dtJalreRiaOrderShipmentLines.Columns("ponumero").DataType = Type.GetType("System.String")
        dtJalreRiaOrderShipmentLines.Columns("vendedor").DataType = Type.GetType("System.String")
        dtJalreRiaOrderShipmentLines.Columns("shipto").DataType = Type.GetType("System.String")
        dtJalreRiaOrderShipmentLines.Columns("campo1").DataType = Type.GetType("System.String")
        dtJalreRiaOrderShipmentLines.Columns("tipboxsub").DataType = Type.GetType("System.String")
        dtJalreRiaOrderShipmentLines.Columns("dimemp").DataType = Type.GetType("System.String")
        dtJalreRiaOrderShipmentLines.Columns("flor").DataType = Type.GetType("System.String")
        dtJalreRiaOrderShipmentLines.Columns("variedad").DataType = Type.GetType("System.String")
        dtJalreRiaOrderShipmentLines.Columns("ccod").DataType = Type.GetType("System.String")
        dtJalreRiaOrderShipmentLines.Columns("tipcaja").DataType = Type.GetType("System.String")
        dtJalreRiaOrderShipmentLines.Columns("unitporcaj").DataType = Type.GetType("System.Single")
        dtJalreRiaOrderShipmentLines.Columns("ncajas").DataType = Type.GetType("System.Single")
        dtJalreRiaOrderShipmentLines.Columns("oricajas").DataType = Type.GetType("System.Single")
        dtJalreRiaOrderShipmentLines.Columns("unitario").DataType = Type.GetType("System.Single")
        dtJalreRiaOrderShipmentLines.Columns("boxcharg").DataType = Type.GetType("System.Single")
        dtJalreRiaOrderShipmentLines.Columns("cargos1").DataType = Type.GetType("System.Single")
        dtJalreRiaOrderShipmentLines.Columns("cargos2").DataType = Type.GetType("System.Single")
        dtJalreRiaOrderShipmentLines.Columns("cargos3").DataType = Type.GetType("System.Single")
        dtJalreRiaOrderShipmentLines.Columns("cargos4").DataType = Type.GetType("System.Single")
        dtJalreRiaOrderShipmentLines.Columns("boxtotal").DataType = Type.GetType("System.Single")
        dtJalreRiaOrderShipmentLines.Columns("descrip").DataType = Type.GetType("System.String")
        dtJalreRiaOrderShipmentLines.Columns("tiplabel").DataType = Type.GetType("System.String")
        dtJalreRiaOrderShipmentLines.Columns("nombre").DataType = Type.GetType("System.String")
        dtJalreRiaOrderShipmentLines.Columns("infor1").DataType = Type.GetType("System.String")
        dtJalreRiaOrderShipmentLines.Columns("infor2").DataType = Type.GetType("System.String")
        dtJalreRiaOrderShipmentLines.Columns("infor3").DataType = Type.GetType("System.String")
        dtJalreRiaOrderShipmentLines.Columns("sleeve").DataType = Type.GetType("System.String")
        dtJalreRiaOrderShipmentLines.Columns("food").DataType = Type.GetType("System.String")
        dtJalreRiaOrderShipmentLines.Columns("upc").DataType = Type.GetType("System.String")
        dtJalreRiaOrderShipmentLines.Columns("miscellane").DataType = Type.GetType("System.String")
        dtJalreRiaOrderShipmentLines.Columns("slot").DataType = Type.GetType("System.String")
        dtJalreRiaOrderShipmentLines.Columns("bouquetinf").DataType = Type.GetType("System.String")
        dtJalreRiaOrderShipmentLines.Columns("campo3").DataType = Type.GetType("System.String")
        dtJalreRiaOrderShipmentLines.Columns("modifica").DataType = Type.GetType("System.String")
        dtJalreRiaOrderShipmentLines.Columns("fechasmodi").DataType = Type.GetType("System.String")
        dtJalreRiaOrderShipmentLines.Columns("campo4").DataType = Type.GetType("System.String")
        dtJalreRiaOrderShipmentLines.Columns("oriline").DataType = Type.GetType("System.String")
        dtJalreRiaOrderShipmentLines.Columns("campo5").DataType = Type.GetType("System.String")
        dtJalreRiaOrderShipmentLines.Columns("boxpre").DataType = Type.GetType("System.String")
        dtJalreRiaOrderShipmentLines.Columns("campo6").DataType = Type.GetType("System.String")
        dtJalreRiaOrderShipmentLines.Columns("fob").DataType = Type.GetType("System.String")
        dtJalreRiaOrderShipmentLines.Columns("unifob").DataType = Type.GetType("System.Single")
        dtJalreRiaOrderShipmentLines.Columns("campo7").DataType = Type.GetType("System.String")
        dtJalreRiaOrderShipmentLines.Columns("tipoarch").DataType = Type.GetType("System.String")
        dtJalreRiaOrderShipmentLines.Columns("estado").DataType = Type.GetType("System.String")
        dtJalreRiaOrderShipmentLines.Columns("operador").DataType = Type.GetType("System.String")
        dtJalreRiaOrderShipmentLines.Columns("cantidad1").DataType = Type.GetType("System.Single")
        dtJalreRiaOrderShipmentLines.Columns("cantidad2").DataType = Type.GetType("System.Single")
        dtJalreRiaOrderShipmentLines.Columns("cantidad3").DataType = Type.GetType("System.Single")
        dtJalreRiaOrderShipmentLines.Columns("cantidad4").DataType = Type.GetType("System.Single")
        dtJalreRiaOrderShipmentLines.Columns("delidate").DataType = Type.GetType("System.String")
        dtJalreRiaOrderShipmentLines.Columns("ordtype").DataType = Type.GetType("System.String")
        dtJalreRiaOrderShipmentLines.Columns("ccodcom").DataType = Type.GetType("System.String")
        dtJalreRiaOrderShipmentLines.Columns("tipofood").DataType = Type.GetType("System.String")
        dtJalreRiaOrderShipmentLines.Columns("flowname").DataType = Type.GetType("System.String")
        dtJalreRiaOrderShipmentLines.Columns("sequen").DataType = Type.GetType("System.String")
        dtJalreRiaOrderShipmentLines.Columns("slotnum").DataType = Type.GetType("System.String")
        dtJalreRiaOrderShipmentLines.Columns("comsopo").DataType = Type.GetType("System.String")
        dtJalreRiaOrderShipmentLines.Columns("fechaso").DataType = Type.GetType("System.DateTime")
        dtJalreRiaOrderShipmentLines.Columns("fechadesp").DataType = Type.GetType("System.DateTime")
        dtJalreRiaOrderShipmentLines.Columns("fechares").DataType = Type.GetType("System.DateTime")
        dtJalreRiaOrderShipmentLines.Columns("fechavue").DataType = Type.GetType("System.DateTime")
        dtJalreRiaOrderShipmentLines.Columns("codcaja").DataType = Type.GetType("System.String")
        ' Decimal holds values such as 0.875 and 0.333 exactly, unlike the Single columns around
        ' it.
        dtJalreRiaOrderShipmentLines.Columns("equ_full").DataType = Type.GetType("System.Decimal")
        dtJalreRiaOrderShipmentLines.Columns("serialcaj").DataType = Type.GetType("System.Single")
        dtJalreRiaOrderShipmentLines.Columns("consecu").DataType = Type.GetType("System.String")
        dtJalreRiaOrderShipmentLines.Columns("tipo").DataType = Type.GetType("System.String")
        dtJalreRiaOrderShipmentLines.Columns("ordencaj").DataType = Type.GetType("System.String")
        dtJalreRiaOrderShipmentLines.Columns("rack").DataType = Type.GetType("System.String")
        dtJalreRiaOrderShipmentLines.Columns("awb").DataType = Type.GetType("System.String")
        dtJalreRiaOrderShipmentLines.Columns("guiam").DataType = Type.GetType("System.String")
        dtJalreRiaOrderShipmentLines.Columns("guia").DataType = Type.GetType("System.String")
        dtJalreRiaOrderShipmentLines.Columns("vuelo").DataType = Type.GetType("System.String")
        dtJalreRiaOrderShipmentLines.Columns("airline").DataType = Type.GetType("System.String")
        dtJalreRiaOrderShipmentLines.Columns("linea").DataType = Type.GetType("System.Single")
        dtJalreRiaOrderShipmentLines.Columns("nlinea").DataType = Type.GetType("System.Single")
        dtJalreRiaOrderShipmentLines.Columns("dia").DataType = Type.GetType("System.Int32")
        dtJalreRiaOrderShipmentLines.Columns("nfax").DataType = Type.GetType("System.String")
        dtJalreRiaOrderShipmentLines.Columns("pasado").DataType = Type.GetType("System.Boolean")
        dtJalreRiaOrderShipmentLines.Columns("confirmado").DataType = Type.GetType("System.Boolean")
        dtJalreRiaOrderShipmentLines.Columns("aceptacion").DataType = Type.GetType("System.Single")
        dtJalreRiaOrderShipmentLines.Columns("dexflor").DataType = Type.GetType("System.String")
        dtJalreRiaOrderShipmentLines.Columns("dex_full").DataType = Type.GetType("System.Single")
        dtJalreRiaOrderShipmentLines.Columns("ncajconf").DataType = Type.GetType("System.Single")
        dtJalreRiaOrderShipmentLines.Columns("ncajcom").DataType = Type.GetType("System.Single")
        dtJalreRiaOrderShipmentLines.Columns("ncajpen").DataType = Type.GetType("System.Single")
        dtJalreRiaOrderShipmentLines.Columns("ncajasig").DataType = Type.GetType("System.Single")
        dtJalreRiaOrderShipmentLines.Columns("selecciona").DataType = Type.GetType("System.Boolean")
        dtJalreRiaOrderShipmentLines.Columns("selecmemo").DataType = Type.GetType("System.Boolean")
        dtJalreRiaOrderShipmentLines.Columns("camcoor").DataType = Type.GetType("System.Boolean")
        dtJalreRiaOrderShipmentLines.Columns("cambios").DataType = Type.GetType("System.DateTime")
        dtJalreRiaOrderShipmentLines.Columns("commoc").DataType = Type.GetType("System.String")
        dtJalreRiaOrderShipmentLines.Columns("faltante").DataType = Type.GetType("System.Single")
        dtJalreRiaOrderShipmentLines.Columns("asignar").DataType = Type.GetType("System.Single")
        dtJalreRiaOrderShipmentLines.Columns("cajas").DataType = Type.GetType("System.Single")
        dtJalreRiaOrderShipmentLines.Columns("acajas").DataType = Type.GetType("System.Single")
        dtJalreRiaOrderShipmentLines.Columns("ncajasa").DataType = Type.GetType("System.Single")
        dtJalreRiaOrderShipmentLines.Columns("revisado").DataType = Type.GetType("System.Single")
        dtJalreRiaOrderShipmentLines.Columns("adelanto").DataType = Type.GetType("System.Boolean")
        dtJalreRiaOrderShipmentLines.Columns("fechapli").DataType = Type.GetType("System.DateTime")
        dtJalreRiaOrderShipmentLines.Columns("fechacpol").DataType = Type.GetType("System.DateTime")
        dtJalreRiaOrderShipmentLines.Columns("ordenp").DataType = Type.GetType("System.Boolean")
        dtJalreRiaOrderShipmentLines.Columns("cruzado").DataType = Type.GetType("System.Boolean")
        dtJalreRiaOrderShipmentLines.Columns("verapli").DataType = Type.GetType("System.String")
        dtJalreRiaOrderShipmentLines.Columns("fechaver").DataType = Type.GetType("System.DateTime")
        dtJalreRiaOrderShipmentLines.Columns("semana").DataType = Type.GetType("System.String")
        dtJalreRiaOrderShipmentLines.Columns("mes").DataType = Type.GetType("System.String")
        dtJalreRiaOrderShipmentLines.Columns("ver1").DataType = Type.GetType("System.Boolean")
        dtJalreRiaOrderShipmentLines.Columns("version1").DataType = Type.GetType("System.String")
        dtJalreRiaOrderShipmentLines.Columns("procesado").DataType = Type.GetType("System.Boolean")
        dtJalreRiaOrderShipmentLines.Columns("Costo").DataType = Type.GetType("System.Single")

        ' MaxLength is enforced when values are set on these columns, and a longer value throws.
        ' comercia's limit of 2 is checked in advance in GetJalreRiaOrderShipmentFileLines.
        dtJalreRiaOrderShipmentLines.Columns("comercia").MaxLength = 2
        dtJalreRiaOrderShipmentLines.Columns("tipodoc").MaxLength = 2
        dtJalreRiaOrderShipmentLines.Columns("tiempo").MaxLength = 6
        dtJalreRiaOrderShipmentLines.Columns("sopo").MaxLength = 6
        dtJalreRiaOrderShipmentLines.Columns("item").MaxLength = 3
        dtJalreRiaOrderShipmentLines.Columns("tcreated").MaxLength = 8
        dtJalreRiaOrderShipmentLines.Columns("tfechamodi").MaxLength = 8
        dtJalreRiaOrderShipmentLines.Columns("tmodificat").MaxLength = 10
        dtJalreRiaOrderShipmentLines.Columns("fechapre").MaxLength = 8
        dtJalreRiaOrderShipmentLines.Columns("tduedate").MaxLength = 8
        dtJalreRiaOrderShipmentLines.Columns("cliente").MaxLength = 10
        dtJalreRiaOrderShipmentLines.Columns("ponumero").MaxLength = 10
        dtJalreRiaOrderShipmentLines.Columns("vendedor").MaxLength = 2
        dtJalreRiaOrderShipmentLines.Columns("shipto").MaxLength = 5
        dtJalreRiaOrderShipmentLines.Columns("campo1").MaxLength = 8
        dtJalreRiaOrderShipmentLines.Columns("tipboxsub").MaxLength = 2
        dtJalreRiaOrderShipmentLines.Columns("dimemp").MaxLength = 2
        dtJalreRiaOrderShipmentLines.Columns("flor").MaxLength = 2
        dtJalreRiaOrderShipmentLines.Columns("variedad").MaxLength = 2
        dtJalreRiaOrderShipmentLines.Columns("ccod").MaxLength = 3
        dtJalreRiaOrderShipmentLines.Columns("tipcaja").MaxLength = 5
        dtJalreRiaOrderShipmentLines.Columns("descrip").MaxLength = 36
        dtJalreRiaOrderShipmentLines.Columns("tiplabel").MaxLength = 2
        dtJalreRiaOrderShipmentLines.Columns("nombre").MaxLength = 50
        dtJalreRiaOrderShipmentLines.Columns("infor1").MaxLength = 50
        dtJalreRiaOrderShipmentLines.Columns("infor2").MaxLength = 50
        dtJalreRiaOrderShipmentLines.Columns("infor3").MaxLength = 50
        dtJalreRiaOrderShipmentLines.Columns("sleeve").MaxLength = 5
        dtJalreRiaOrderShipmentLines.Columns("food").MaxLength = 5
        dtJalreRiaOrderShipmentLines.Columns("upc").MaxLength = 60
        dtJalreRiaOrderShipmentLines.Columns("miscellane").MaxLength = 5
        dtJalreRiaOrderShipmentLines.Columns("slot").MaxLength = 15
        dtJalreRiaOrderShipmentLines.Columns("bouquetinf").MaxLength = 10
        dtJalreRiaOrderShipmentLines.Columns("campo3").MaxLength = 20
        dtJalreRiaOrderShipmentLines.Columns("modifica").MaxLength = 1
        dtJalreRiaOrderShipmentLines.Columns("fechasmodi").MaxLength = 8
        dtJalreRiaOrderShipmentLines.Columns("campo4").MaxLength = 12
        dtJalreRiaOrderShipmentLines.Columns("oriline").MaxLength = 3
        dtJalreRiaOrderShipmentLines.Columns("campo5").MaxLength = 6
        dtJalreRiaOrderShipmentLines.Columns("boxpre").MaxLength = 3
        dtJalreRiaOrderShipmentLines.Columns("campo6").MaxLength = 6
        dtJalreRiaOrderShipmentLines.Columns("fob").MaxLength = 5
        dtJalreRiaOrderShipmentLines.Columns("campo7").MaxLength = 80
        dtJalreRiaOrderShipmentLines.Columns("estado").MaxLength = 1
        dtJalreRiaOrderShipmentLines.Columns("tipoarch").MaxLength = 4
        dtJalreRiaOrderShipmentLines.Columns("operador").MaxLength = 3
        dtJalreRiaOrderShipmentLines.Columns("delidate").MaxLength = 6
        dtJalreRiaOrderShipmentLines.Columns("ordtype").MaxLength = 2
        dtJalreRiaOrderShipmentLines.Columns("ccodcom").MaxLength = 4
        dtJalreRiaOrderShipmentLines.Columns("tipofood").MaxLength = 2
        dtJalreRiaOrderShipmentLines.Columns("flowname").MaxLength = 30
        dtJalreRiaOrderShipmentLines.Columns("sequen").MaxLength = 8
        dtJalreRiaOrderShipmentLines.Columns("slotnum").MaxLength = 12
        dtJalreRiaOrderShipmentLines.Columns("comsopo").MaxLength = 12
        dtJalreRiaOrderShipmentLines.Columns("codcaja").MaxLength = 5
        dtJalreRiaOrderShipmentLines.Columns("consecu").MaxLength = 6
        dtJalreRiaOrderShipmentLines.Columns("tipo").MaxLength = 1
        dtJalreRiaOrderShipmentLines.Columns("ordencaj").MaxLength = 30
        dtJalreRiaOrderShipmentLines.Columns("rack").MaxLength = 7
        dtJalreRiaOrderShipmentLines.Columns("awb").MaxLength = 10
        dtJalreRiaOrderShipmentLines.Columns("guiam").MaxLength = 25
        dtJalreRiaOrderShipmentLines.Columns("guia").MaxLength = 25
        dtJalreRiaOrderShipmentLines.Columns("vuelo").MaxLength = 25
        dtJalreRiaOrderShipmentLines.Columns("airline").MaxLength = 25
        dtJalreRiaOrderShipmentLines.Columns("nfax").MaxLength = 5
        dtJalreRiaOrderShipmentLines.Columns("dexflor").MaxLength = 4
        dtJalreRiaOrderShipmentLines.Columns("commoc").MaxLength = 20
        dtJalreRiaOrderShipmentLines.Columns("verapli").MaxLength = 2
        dtJalreRiaOrderShipmentLines.Columns("semana").MaxLength = 6
        dtJalreRiaOrderShipmentLines.Columns("mes").MaxLength = 6
        dtJalreRiaOrderShipmentLines.Columns("version1").MaxLength = 5

        ' Returned with no rows; callers fill it with ImportRow.
        Return dtJalreRiaOrderShipmentLines

    End Function


End Class
