' Reads hardgood, packaging and box records from SQL Server and turns each data reader row into a
' business entity. GetBox is the public entry point. It runs a parameterized query on tblBoxes and
' hands the first row to LoadThinBox, which fetches the box's hardgood lines through
' GetThinBoxHardgoods while the outer reader is still open. The private Load functions copy
' columns by name through the FormatLoadEntitie helpers. Several of them also make further
' lookups: the subtype of "Other" hardgoods, the vendor code of components, and the hardgood
' behind each box line.
Imports JalriNo.Hardgoods.BusinessEntities
Imports System.Data.SqlClient
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Hardgoods
Imports JalriNo.Common.DataAccess
Imports JalriNo.Products.BusinessEntities
Imports GalviNor.Core.Win.DataAccess

Partial Public Class DBManagerHardgoods
    Inherits JalriNo.Common.DataAccess.DBManagerCommon

    ''' <summary>
    ''' Hands the connection string straight to the base class; GetBox opens and closes a fresh
    ''' SqlConnection on every call instead of keeping one here.
    ''' </summary>
    Public Sub New(ByVal ConnectionString As String)
        MyBase.New(ConnectionString)
    End Sub

#Region "Load Entities"

    ''' <summary>
    ''' Maps a row carrying HardgoodId, Name and Type columns; only the type name is read, not its
    ''' id. When the name equals "Other", GetHardgoodSubType is called with the hardgood id, so each
    ''' such row costs one extra lookup. Any other type leaves the subtype as Nothing.
    ''' </summary>
    Private Function LoadThinHardgood(ByVal DataReader As IDataReader) _
    As ThinHardgood
        Dim loThinHardgood As New ThinHardgood
        loThinHardgood.Id = FormatLoadEntitieInteger(DataReader.Item("HardgoodId"))
        loThinHardgood.Name = FormatLoadEntitieString(DataReader.Item("Name"))
        loThinHardgood.HardgoodType.Name = FormatLoadEntitieString(DataReader.Item("Type"))
        If loThinHardgood.HardgoodType.Name = "Other" Then
            Dim loHardgoodSubType As New HardgoodSubType
            loHardgoodSubType = GetHardgoodSubType(loThinHardgood.Id)
            loThinHardgood.HardgoodType.HardgoodSubType = loHardgoodSubType
        Else
            loThinHardgood.HardgoodType.HardgoodSubType = Nothing
        End If

        Return loThinHardgood
    End Function

    ''' <summary>
    ''' Builds a component line from the referenced hardgood plus a quantity. The quantity is read
    ''' as a Double, so fractional amounts such as 0.5 are kept.
    ''' </summary>
    Private Function LoadThinHardgoodComponent(ByVal DataReader As IDataReader) _
    As ThinHardgoodComponent
        Dim loThinHardgoodComponent As New ThinHardgoodComponent
        Dim lsType As String
        lsType = FormatLoadEntitieString(DataReader.Item("Type"))
        loThinHardgoodComponent.Hardgood.Id = FormatLoadEntitieInteger(DataReader.Item("HardgoodId"))
        loThinHardgoodComponent.Hardgood.Name = FormatLoadEntitieString(DataReader.Item("Name"))
        loThinHardgoodComponent.Hardgood.HardgoodType.Name = lsType

        ' The Code column is optional here. When the result set has no such column the read fails,
        ' and the empty Catch lets the row load anyway with the type code left unset.
        Try
            loThinHardgoodComponent.Hardgood.HardgoodType.Code = FormatLoadEntitieString(DataReader.Item("Code"))
        Catch ex As Exception

        End Try

        ' Must run after Id and HardgoodType are filled, because the vendor code is looked up from
        ' those two values rather than read from this row. Any Code read above travels inside the
        ' type object passed in.
        loThinHardgoodComponent.Hardgood.VendorCode = GetHardgoodVendorCode(loThinHardgoodComponent.Hardgood.Id, loThinHardgoodComponent.Hardgood.HardgoodType)
        loThinHardgoodComponent.Quantity = FormatLoadEntitieDouble(DataReader.Item("Quantity"))


        Return loThinHardgoodComponent
    End Function


    ''' <summary>
    ''' Returns a ThinHardgood filled from a full hardgood row: vendor, cost, owner, foreign id,
    ''' modification date and integration code. Only the type id is set, not its name or subtype, so
    ''' callers needing those must resolve them from the id.
    ''' </summary>
    Private Function LoadHardgood(ByVal DataReader As IDataReader) _
    As ThinHardgood
        Dim loHardgood As New ThinHardgood

        loHardgood.Id = FormatLoadEntitieInteger(DataReader.Item("HardgoodId"))
        loHardgood.Name = FormatLoadEntitieString(DataReader.Item("Name"))
        loHardgood.HardgoodType.Id = FormatLoadEntitieInteger(DataReader.Item("TypeId"))
        loHardgood.VendorId = FormatLoadEntitieInteger(DataReader.Item("VendorId"))
        loHardgood.VendorCode = FormatLoadEntitieString(DataReader.Item("VendorCode"))
        loHardgood.Description = FormatLoadEntitieString(DataReader.Item("Description"))
        loHardgood.Cost = FormatLoadEntitieDouble(DataReader.Item("Cost"))
        ' The OwnerCompanyId column lands in OwnerId; every full loader below repeats this
        ' mapping.
        loHardgood.OwnerId = FormatLoadEntitieInteger(DataReader.Item("OwnerCompanyId"))
        loHardgood.ForeignId = FormatLoadEntitieInteger(DataReader.Item("ForeignId"))
        loHardgood.DateModified = FormatLoadEntitieDate(DataReader.Item("DateModified"))
        loHardgood.IntegrationCode = FormatLoadEntitieString(DataReader.Item("IntegrationCode"))

        Return loHardgood
    End Function

    ''' <summary>
    ''' Cardboard rows carry three dimensions (width, height, length) and a category. Only the
    ''' category id is set, so the rest of the category object stays at its defaults.
    ''' </summary>
    Private Function LoadCardboard(ByVal DataReader As IDataReader) _
    As Cardboard
        Dim loCardboard As New Cardboard
        loCardboard.Id = FormatLoadEntitieInteger(DataReader.Item("CardboardId"))
        loCardboard.Name = FormatLoadEntitieString(DataReader.Item("Name"))
        loCardboard.Category.Id = FormatLoadEntitieInteger(DataReader.Item("CategoryId"))
        loCardboard.Width = FormatLoadEntitieDouble(DataReader.Item("Width"))
        loCardboard.Height = FormatLoadEntitieDouble(DataReader.Item("Height"))
        loCardboard.Length = FormatLoadEntitieDouble(DataReader.Item("Length"))
        loCardboard.Cost = FormatLoadEntitieDouble(DataReader.Item("Cost"))
        loCardboard.VendorId = FormatLoadEntitieInteger(DataReader.Item("VendorId"))
        loCardboard.VendorCode = FormatLoadEntitieString(DataReader.Item("VendorCode"))
        loCardboard.Description = FormatLoadEntitieString(DataReader.Item("Description"))
        loCardboard.OwnerId = FormatLoadEntitieInteger(DataReader.Item("OwnerCompanyId"))
        loCardboard.ForeignId = FormatLoadEntitieInteger(DataReader.Item("ForeignId"))
        loCardboard.DateModified = FormatLoadEntitieDate(DataReader.Item("DateModified"))

        Return loCardboard
    End Function

    ''' <summary>
    ''' Candles carry a single Length dimension and link to no category or type id, unlike the other
    ''' hardgood loaders.
    ''' </summary>
    Private Function LoadCandle(ByVal DataReader As IDataReader) _
    As Candle
        Dim loCandle As New Candle
        loCandle.Id = FormatLoadEntitieInteger(DataReader.Item("CandleId"))
        loCandle.Name = FormatLoadEntitieString(DataReader.Item("Name"))
        loCandle.Length = FormatLoadEntitieDouble(DataReader.Item("Length"))
        loCandle.VendorId = FormatLoadEntitieInteger(DataReader.Item("VendorId"))
        loCandle.VendorCode = FormatLoadEntitieString(DataReader.Item("VendorCode"))
        loCandle.Description = FormatLoadEntitieString(DataReader.Item("Description"))
        loCandle.Cost = FormatLoadEntitieDouble(DataReader.Item("Cost"))
        loCandle.OwnerId = FormatLoadEntitieInteger(DataReader.Item("OwnerCompanyId"))
        loCandle.ForeignId = FormatLoadEntitieInteger(DataReader.Item("ForeignId"))
        loCandle.DateModified = FormatLoadEntitieDate(DataReader.Item("DateModified"))

        Return loCandle
    End Function

    ''' <summary>
    ''' Containers combine width, height and diameter with category and material links. As in the
    ''' other loaders, the related objects receive only their ids.
    ''' </summary>
    Private Function LoadContainer(ByVal DataReader As IDataReader) _
    As Container
        Dim loContainer As New Container
        loContainer.Id = FormatLoadEntitieInteger(DataReader.Item("ContainerId"))
        loContainer.Name = FormatLoadEntitieString(DataReader.Item("Name"))
        loContainer.Category.Id = FormatLoadEntitieInteger(DataReader.Item("CategoryId"))
        loContainer.Width = FormatLoadEntitieDouble(DataReader.Item("Width"))
        loContainer.Height = FormatLoadEntitieDouble(DataReader.Item("Height"))
        loContainer.Material.Id = FormatLoadEntitieInteger(DataReader.Item("MaterialId"))
        loContainer.BqCode = FormatLoadEntitieString(DataReader.Item("BqCode"))
        loContainer.Diameter = FormatLoadEntitieDouble(DataReader.Item("Diameter"))
        loContainer.VendorId = FormatLoadEntitieInteger(DataReader.Item("VendorId"))
        loContainer.VendorCode = FormatLoadEntitieString(DataReader.Item("VendorCode"))
        loContainer.Description = FormatLoadEntitieString(DataReader.Item("Description"))
        loContainer.Cost = FormatLoadEntitieDouble(DataReader.Item("Cost"))
        loContainer.OwnerId = FormatLoadEntitieInteger(DataReader.Item("OwnerCompanyId"))
        loContainer.ForeignId = FormatLoadEntitieInteger(DataReader.Item("ForeignId"))
        loContainer.DateModified = FormatLoadEntitieDate(DataReader.Item("DateModified"))

        Return loContainer
    End Function

    ''' <summary>
    ''' Picks are keyed by PickId and carry a type id and a single length.
    ''' </summary>
    Private Function LoadPick(ByVal DataReader As IDataReader) _
    As Pick
        Dim loPick As New Pick
        loPick.Id = FormatLoadEntitieInteger(DataReader.Item("PickId"))
        loPick.HardgoodType.Id = FormatLoadEntitieInteger(DataReader.Item("TypeId"))
        loPick.Name = FormatLoadEntitieString(DataReader.Item("Name"))
        loPick.Length = FormatLoadEntitieDouble(DataReader.Item("Length"))
        loPick.VendorId = FormatLoadEntitieInteger(DataReader.Item("VendorId"))
        loPick.VendorCode = FormatLoadEntitieString(DataReader.Item("VendorCode"))
        loPick.Description = FormatLoadEntitieString(DataReader.Item("Description"))
        loPick.Cost = FormatLoadEntitieDouble(DataReader.Item("Cost"))
        loPick.OwnerId = FormatLoadEntitieInteger(DataReader.Item("OwnerCompanyId"))
        loPick.ForeignId = FormatLoadEntitieInteger(DataReader.Item("ForeignId"))
        loPick.DateModified = FormatLoadEntitieDate(DataReader.Item("DateModified"))

        Return loPick
    End Function

    ''' <summary>
    ''' Sleeves are the widest row. Besides length they store bottom, top and thickness measures,
    ''' and they link to category, pattern and shape by id only.
    ''' </summary>
    Private Function LoadSleeve(ByVal DataReader As IDataReader) _
    As Sleeve
        Dim loSleeve As New Sleeve

        loSleeve.Id = FormatLoadEntitieInteger(DataReader.Item("SleeveId"))
        loSleeve.Name = FormatLoadEntitieString(DataReader.Item("Name"))
        loSleeve.HardgoodType.Id = FormatLoadEntitieInteger(DataReader.Item("TypeId"))
        loSleeve.Length = FormatLoadEntitieDouble(DataReader.Item("Length"))
        loSleeve.VendorId = FormatLoadEntitieInteger(DataReader.Item("VendorId"))
        loSleeve.VendorCode = FormatLoadEntitieString(DataReader.Item("VendorCode"))
        loSleeve.Bottom = FormatLoadEntitieDouble(DataReader.Item("Bottom"))
        loSleeve.Top = FormatLoadEntitieDouble(DataReader.Item("Top"))
        loSleeve.Thickness = FormatLoadEntitieDouble(DataReader.Item("Thickness"))
        loSleeve.Category.Id = FormatLoadEntitieInteger(DataReader.Item("CategoryId"))
        loSleeve.Pattern.Id = FormatLoadEntitieInteger(DataReader.Item("PatternId"))
        loSleeve.BqCode = FormatLoadEntitieString(DataReader.Item("BqCode"))
        loSleeve.Shape.Id = FormatLoadEntitieInteger(DataReader.Item("ShapeId"))
        loSleeve.Cost = FormatLoadEntitieDouble(DataReader.Item("Cost"))
        loSleeve.OwnerId = FormatLoadEntitieInteger(DataReader.Item("OwnerCompanyId"))
        loSleeve.ForeignId = FormatLoadEntitieInteger(DataReader.Item("ForeignId"))
        loSleeve.DateModified = FormatLoadEntitieDate(DataReader.Item("DateModified"))

        Return loSleeve
    End Function

    ''' <summary>
    ''' Box rows are keyed by the string BoxCode, not an integer id. They carry a ForeignCode string
    ''' where the hardgood loaders read an integer ForeignId, and their Bouquet, RoseBouquet,
    ''' Arrangement, Consumer and Bulk columns are read as integers.
    ''' </summary>
    Private Function LoadThinBox(ByVal DataReader As IDataReader) _
    As ThinBox
        Dim loThinBox As New ThinBox

        loThinBox.BoxCode = FormatLoadEntitieString(DataReader.Item("BoxCode"))
        loThinBox.Name = FormatLoadEntitieString(DataReader.Item("Name"))
        loThinBox.Bouquet = FormatLoadEntitieInteger(DataReader.Item("Bouquet"))
        loThinBox.RoseBouquet = FormatLoadEntitieInteger(DataReader.Item("RoseBouquet"))
        loThinBox.Arrangement = FormatLoadEntitieInteger(DataReader.Item("Arrangement"))
        loThinBox.Consumer = FormatLoadEntitieInteger(DataReader.Item("Consumer"))
        loThinBox.Bulk = FormatLoadEntitieInteger(DataReader.Item("Bulk"))
        loThinBox.Length = FormatLoadEntitieDouble(DataReader.Item("Length"))
        loThinBox.Width = FormatLoadEntitieDouble(DataReader.Item("Width"))
        loThinBox.Height = FormatLoadEntitieDouble(DataReader.Item("Height"))
        loThinBox.BoxTypeId = FormatLoadEntitieInteger(DataReader.Item("BoxTypeId"))
        loThinBox.FullEquivalent = FormatLoadEntitieInteger(DataReader.Item("FullEquivalent"))
        loThinBox.BoxesPerPallet = FormatLoadEntitieInteger(DataReader.Item("BoxesPerPallet"))
        ' BoxSizeCode is optional in the same way as Code in component rows: a result set without
        ' it still loads, with the size code left unset.
        Try
            loThinBox.BoxSizeCode = FormatLoadEntitieString(DataReader.Item("BoxSizeCode"))
        Catch ex As Exception

        End Try

        loThinBox.OwnerId = FormatLoadEntitieInteger(DataReader.Item("OwnerCompanyId"))
        loThinBox.ForeignCode = FormatLoadEntitieString(DataReader.Item("ForeignCode"))
        loThinBox.DateModified = FormatLoadEntitieDate(DataReader.Item("DateModified"))
        ' Runs a further lookup for every box loaded and needs BoxCode set first. If that lookup
        ' throws, the exception leaves this function, and GetBox passes it on to its caller.
        loThinBox.ThinBoxHardgoods = GetThinBoxHardgoods(loThinBox.BoxCode)

        Return loThinBox
    End Function

    ''' <summary>
    ''' Maps one line of a box's contents: the box code, the hardgood it names and its quantity. The
    ''' hardgood comes from a separate lookup for each row rather than from this reader.
    ''' </summary>
    Private Function LoadThinBoxHardgood(ByVal DataReader As IDataReader) _
    As ThinBoxHardgood
        Dim loThinBoxHardgood As New ThinBoxHardgood
        loThinBoxHardgood.BoxCode = FormatLoadEntitieString(DataReader.Item("BoxCode"))
        ' HardgoodId is read as a Double and then narrowed with CInt, which rounds to the nearest
        ' integer and sends halves to the even neighbour, so 2.5 becomes 2 and 3.5 becomes 4. Type
        ' goes through CStr directly rather than a formatting helper, so that column must hold a
        ' value.
        loThinBoxHardgood.Hardgood = GetThinHardgoodFromIdAndType _
                                    (CInt(FormatLoadEntitieDouble(DataReader.Item("HardgoodId"))), CStr(DataReader.Item("Type")))
        loThinBoxHardgood.Quantity = FormatLoadEntitieDouble(DataReader.Item("Quantity"))

        Return loThinBoxHardgood
    End Function

#End Region

#Region "Box"

    ''' <summary>
    ''' Returns the box with the given code together with its hardgood lines, or Nothing when no row
    ''' matches. The code is passed as a parameter and is never spliced into the SQL text.
    ''' </summary>
    Public Function GetBox(ByVal BoxCode As String) _
    As ThinBox
        Dim Connection As New SqlConnection(Me.ConnString)
        Dim Command As New SqlCommand
        Dim DataReader As IDataReader = Nothing
        Dim lsSQL As String = ""
        Dim loBox As ThinBox = Nothing

        lsSQL = " SELECT  * from tblBoxes"
        lsSQL = lsSQL & " WHERE BoxCode = @BoxCode"


        Connection.Open()
        Command.Connection = Connection
        Command.CommandText = lsSQL
        ' A Nothing code is sent as an empty string so the parameter always carries a value; such
        ' a call then matches only boxes whose code is empty.
        Command.Parameters.AddWithValue("@BoxCode", If(BoxCode, String.Empty))
        Try
            '  recover data
            DataReader = Command.ExecuteReader()
            ' Only the first matching row is used. If several rows share the code, the rest are
            ' ignored, and which one comes first is whatever order the server returns.
            If DataReader.Read() Then

                ' The reader and connection stay open while LoadThinBox makes its own nested
                ' lookup for the box contents.
                loBox = LoadThinBox(DataReader)

            End If
        Catch ex As Exception
            ' Rethrows the same exception with its stack trace intact, so the caller sees the
            ' failure after Finally has released the reader and connection.
            Throw
        Finally
            ' The reader is still Nothing if ExecuteReader failed, hence the check. It is closed
            ' and disposed only while it remains open.
            If Not DataReader Is Nothing Then
                If Not DataReader.IsClosed Then
                    DataReader.Close()
                    DataReader.Dispose()
                End If
            End If
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try

        Return loBox
    End Function


#End Region

End Class
