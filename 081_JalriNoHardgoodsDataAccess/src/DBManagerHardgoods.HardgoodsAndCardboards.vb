' Reads and writes hardgood, sleeve and cardboard rows in SQL Server and finds the recipe that
' holds exactly a given set of hardgood components. Each method opens its own connection from
' ConnString, runs one or more commands, and closes the connection in a Finally block, so no
' connection or reader is held between calls. The lookup methods pass the current row to
' LoadHardgood or LoadCardboard and then overwrite the type name with a fixed label. The insert
' methods take the new key from the base class's GetNextID before the INSERT, and ToDbValue turns
' Nothing into DBNull for every parameter that is built from an entity property.
Imports System.Data.SqlClient
Imports JalriNo.Hardgoods.BusinessEntities
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Common.DataAccess

Partial Public Class DBManagerHardgoods
    Inherits DBManagerCommon


    'Find the HardgoodRecipeId containing all of the source hardgoods
    Public Function FindHardgoodRecipeOLD(ByVal HardgoodRecipes As HardgoodRecipe) As Integer
        ' One connection and one command are reused for every query in this method, so the
        ' parameters have to be cleared before each new query text is run.
        Dim MySQLCnn As New SqlConnection(ConnString)
        Dim MyCmd As New SqlCommand
        Dim mySQL As String
        Dim myWhere As String = ""
        Dim QtyTotal As Integer = 0
        ' Stays -1 unless a recipe passes both checks below. Callers can treat -1 as "no matching
        ' recipe".
        Dim ReturnValue As Integer = -1
        Dim value As Boolean = False
        Dim RecipeList As New List(Of Integer)
        Dim MyRdr As SqlDataReader
        Dim ListOfQty As New List(Of Integer)
        Dim TypeIndex As Integer = 0

        ' Builds one OR branch per component, for example "(Type = @Type0 AND HardgoodId = 5 AND
        ' Quantity = 2) OR (Type = @Type1 ...)". The first query therefore returns any recipe that
        ' has at least one of the wanted rows.
        mySQL =
            "SELECT HardgoodRecipeId FROM tblHardgoodRecipes WHERE "
        For Each ThinHardgoodComponent As ThinHardgoodComponent In HardgoodRecipes.HardgoodComponents
            myWhere = myWhere & "("
            ' The index gives each component its own type parameter. Because of this, one command
            ' can hold a @TypeN value for every branch.
            myWhere = myWhere & "Type = @Type" & TypeIndex.ToString
            MyCmd.Parameters.AddWithValue("@Type" & TypeIndex.ToString, ThinHardgoodComponent.Hardgood.HardgoodType.Name.Trim)
            TypeIndex = TypeIndex + 1
            ' Only the type name is sent as a parameter. The id and the quantity are written into
            ' the SQL text as numbers.
            myWhere = myWhere & " AND HardgoodId = " & ThinHardgoodComponent.Hardgood.Id.ToString.Trim
            myWhere = myWhere & " AND Quantity = " & ThinHardgoodComponent.Quantity.ToString.Trim
            myWhere = myWhere & ") OR "
            ' This total of the wanted quantities is compared later with SUM(Quantity) of a
            ' candidate recipe. It is what rejects recipes that hold extra rows.
            QtyTotal = QtyTotal + ThinHardgoodComponent.Quantity
        Next
        ' Removes the trailing "OR " and leaves ") ". If HardgoodComponents is empty, myWhere is
        ' "", so Left is called with a length of -3 and throws before any query runs.
        myWhere = Left(myWhere, Len(myWhere) - 3)
        mySQL = mySQL & myWhere
        ' GROUP BY makes each recipe id appear only once in RecipeList, even when it matches
        ' several branches.
        mySQL = mySQL & " GROUP BY HardgoodRecipeId"
        MySQLCnn.Open()
        MyCmd.Connection = MySQLCnn
        Try
            'Fetch a list of HardgoodRecipes holding ANY of the records we are looking for
            With MyCmd
                .CommandText = mySQL
            End With
            MyRdr = MyCmd.ExecuteReader
            While MyRdr.Read()
                ' These candidates are checked in the order the reader returns them, and the first
                ' one that passes both checks wins.
                RecipeList.Add(MyRdr("HardgoodRecipeId"))
            End While

            MyRdr.Close()
            MyCmd.Dispose()

            '-------------------List of Recipes---------------------
            'For each Recipe, make sure it has ALL of our Desired Cardboards/Noms
            For Each RecipeId As Integer In RecipeList
                ' ReturnValue is set before the checks because the per-component query below uses
                ' it in its WHERE clause. If the last candidate fails, it is reset to -1 after the
                ' loop.
                ReturnValue = RecipeId
                value = True

                '-------------------ListofCartons ---------------------
                For Each ThinHardgoodComponent As ThinHardgoodComponent In HardgoodRecipes.HardgoodComponents
                    ' Each query asks whether this one recipe has a row with exactly this type,
                    ' hardgood and quantity. A recipe that holds the same hardgood at another
                    ' quantity does not count.
                    mySQL = "SELECT Quantity FROM tblHardgoodRecipes WHERE "
                    mySQL = mySQL & "HardgoodRecipeId = " & ReturnValue.ToString
                    mySQL = mySQL & " AND ("
                    mySQL = mySQL & "Type =  @Type"
                    ' Clears the @Type0..@TypeN parameters from the first query and the @Type from
                    ' the previous pass, so only this component's value is bound.
                    MyCmd.Parameters.Clear()
                    MyCmd.Parameters.AddWithValue("@Type", ThinHardgoodComponent.Hardgood.HardgoodType.Name.Trim)
                    mySQL = mySQL & " AND HardgoodId = " & ThinHardgoodComponent.Hardgood.Id.ToString.Trim
                    mySQL = mySQL & " AND Quantity = " & ThinHardgoodComponent.Quantity.ToString.Trim
                    mySQL = mySQL & ")"
                    ListOfQty.Clear()
                    With MyCmd
                        .CommandText = mySQL
                    End With
                    MyRdr = MyCmd.ExecuteReader
                    While MyRdr.Read()
                        ListOfQty.Add(MyRdr("Quantity"))
                    End While

                    MyRdr.Close()
                    MyCmd.Dispose()
                    ' No row means this recipe lacks one of the wanted components. The remaining
                    ' components are skipped, and the next candidate is tried.
                    If ListOfQty.Count = 0 Then
                        value = False
                        Exit For 'Because the Recipe did not hold all of the desired Cardboards/Noms
                    End If

                Next
                '-------------------End of ListofCartons--------------
                If value Then
                    'Now we know there are enough records to work with
                    'Try to make sure that the SUM() of their Quantity
                    'is equal to the Quantity we are searching for
                    mySQL = "SELECT SUM(Quantity) AS Quantity FROM tblHardgoodRecipes WHERE HardgoodRecipeId = " & ReturnValue.ToString
                    ' Reached only when every wanted component was found in this recipe. The sum
                    ' then shows whether the recipe also holds other rows.
                    ListOfQty.Clear()
                    ' The SUM query has no parameters, but the @Type from the last component check
                    ' is still attached, so it is cleared here.
                    MyCmd.Parameters.Clear()
                    With MyCmd
                        .CommandText = mySQL
                    End With
                    MyRdr = MyCmd.ExecuteReader
                    While MyRdr.Read()
                        ListOfQty.Add(MyRdr("Quantity"))
                    End While

                    MyRdr.Close()
                    MyCmd.Dispose()
                    ' SUM without GROUP BY returns exactly one row, so index 0 always exists.
                    ' Example: wanted A×2 and B×3 gives a QtyTotal of 5. A recipe holding A×2, B×3
                    ' and C×1 sums to 6 and is rejected, while one holding only A×2 and B×3 sums
                    ' to 5 and is returned.
                    If ListOfQty(0) = QtyTotal Then
                        'Yes! The HardgoodRecipeId contains the exact Cardboards/Noms needed
                        Exit For
                    Else
                        'No, the Recipe holds enough Cardboards/Noms but the quantity in it doesn't match
                        value = False
                    End If
                End If
            Next
            '-------------------End of ListOfRecipes--------------

            If value = False Then ReturnValue = -1
        Catch ex As Exception
            Throw ex
        Finally
            ' This runs on both success and failure, because Open happened before the Try. A query
            ' error still closes the connection.
            MySQLCnn.Close()
            MyCmd.Dispose()
            MySQLCnn.Dispose()
        End Try
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Returns Nothing when no row has this id; an error while reading throws. An error
    ''' opening the connection is raised as well, because Open is outside the Try.
    ''' </summary>
    Public Function GetHardgood(ByVal HardgoodId As Integer) As ThinHardgood
        ' Reader starts as Nothing so the Finally block can tell whether ExecuteReader ever
        ' returned a reader.
        Dim Connection As SqlConnection = New SqlConnection(ConnString)
        Dim Command As SqlCommand = New SqlCommand
        Dim Reader As IDataReader = Nothing
        Dim mySQL As String = ""


        mySQL = " SELECT  * from tblHardgoods"
        ' The id is an Integer, so it is added to the SQL text as plain digits.
        mySQL = mySQL & " WHERE HardgoodId = " + HardgoodId.ToString

        Connection.Open()
        Command.Connection = Connection

        Command.CommandText = mySQL

        Dim MyHardgood As ThinHardgood
        Try
            Reader = Command.ExecuteReader()
            If Reader.Read Then
                ' LoadHardgood reads the row the reader is positioned on, so it is only called
                ' after Read has returned True.
                MyHardgood = LoadHardgood(Reader)
                ' The type name is always replaced with "Other", whatever type the row holds.
                MyHardgood.HardgoodType.Name = "Other"
            Else
                MyHardgood = Nothing
            End If
        Catch ex As Exception
            Throw
        Finally
            ' Reader stays Nothing when ExecuteReader throws, so the reader cleanup is skipped and
            ' only the connection and the command are released.
            If Not Reader Is Nothing Then
                If Not Reader.IsClosed Then
                    Reader.Close()
                    Reader.Dispose()
                End If
            End If
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try

        Return MyHardgood
    End Function


    Public Function GetHardgoodByVendorCode(ByVal VendorCode As String) As ThinHardgood
        Dim Connection As SqlConnection = New SqlConnection(ConnString)
        Dim Command As SqlCommand = New SqlCommand
        Dim Reader As IDataReader = Nothing
        Dim mySQL As String = ""


        ' TOP (1) returns at most one row even when several hardgoods share a vendor code. With no
        ' ORDER BY, SQL does not fix which of them is returned.
        mySQL = " SELECT  TOP (1) * From tblHardgoods"
        mySQL += " WHERE VendorCode = @VendorCode"
        ' ToDbValue sends DBNull for a Nothing code. Under standard SQL comparison rules,
        ' "VendorCode = NULL" matches no row, so the method then returns Nothing.
        Command.Parameters.AddWithValue("@VendorCode", ToDbValue(VendorCode))

        Connection.Open()
        Command.Connection = Connection

        Command.CommandText = mySQL

        Dim MyHardgood As ThinHardgood
        Try
            Reader = Command.ExecuteReader()
            If Reader.Read Then
                MyHardgood = LoadHardgood(Reader)
                ' Hardgoods found by vendor code get the same fixed "Other" type name as
                ' GetHardgood.
                MyHardgood.HardgoodType.Name = "Other"
            Else
                MyHardgood = Nothing
            End If
        Catch ex As Exception
            Throw
        Finally
            If Not Reader Is Nothing Then
                If Not Reader.IsClosed Then
                    Reader.Close()
                    Reader.Dispose()
                End If
            End If
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try

        Return MyHardgood
    End Function

    Public Function GetHardgoodSleeveByVendorCode(ByVal VendorCode As String) As ThinHardgood
        Dim Connection As SqlConnection = New SqlConnection(ConnString)
        Dim Command As SqlCommand = New SqlCommand
        Dim Reader As IDataReader = Nothing
        Dim mySQL As String = ""


        ' Sleeves live in their own table but are read with LoadHardgood into a ThinHardgood. The
        ' table must therefore provide the columns that loader reads.
        mySQL = " SELECT  TOP (1) * From tblSleeves"
        mySQL += " WHERE VendorCode = @VendorCode"
        Command.Parameters.AddWithValue("@VendorCode", ToDbValue(VendorCode))

        Connection.Open()
        Command.Connection = Connection

        Command.CommandText = mySQL

        Dim MyHardgood As ThinHardgood
        Try
            Reader = Command.ExecuteReader()
            If Reader.Read Then
                MyHardgood = LoadHardgood(Reader)
                ' "Sleeve" is what tells callers that this ThinHardgood came from tblSleeves and
                ' not from tblHardgoods.
                MyHardgood.HardgoodType.Name = "Sleeve"
            Else
                MyHardgood = Nothing
            End If
        Catch ex As Exception
            Throw
        Finally
            If Not Reader Is Nothing Then
                If Not Reader.IsClosed Then
                    Reader.Close()
                    Reader.Dispose()
                End If
            End If
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try

        Return MyHardgood
    End Function

    Public Function GetHardgoodExternal(ByVal Hardgood As ThinHardgood) As ThinHardgood
        Dim MyHardgood As ThinHardgood
        Dim Connection As SqlConnection = New SqlConnection(ConnString)
        Dim Command As SqlCommand = New SqlCommand
        Dim Reader As IDataReader = Nothing
        ' Looks up a hardgood by the owner-company and foreign-id pair of the passed object, not
        ' by HardgoodId. The result is a new object, and the argument is not changed.
        Dim mySQL As String = "Select * from tblHardgoods WHERE OwnerCompanyId = " & Hardgood.OwnerId.ToString
        ' Both ids are written into the text as numbers. If several rows share the pair, only the
        ' first row the reader returns is loaded.
        mySQL = mySQL & " AND ForeignId = " & Hardgood.ForeignId.ToString
        Connection.Open()
        Command.Connection = Connection

        Command.CommandText = mySQL
        Try
            Reader = Command.ExecuteReader()
            If Reader.Read Then
                MyHardgood = LoadHardgood(Reader)
                MyHardgood.HardgoodType.Name = "Other"
            Else
                ' Nothing here lets callers decide between UpdateHardgood and InsertHardgood for
                ' an external record.
                MyHardgood = Nothing
            End If
        Catch ex As Exception
            Throw
        Finally
            If Not Reader Is Nothing Then
                If Not Reader.IsClosed Then
                    Reader.Close()
                    Reader.Dispose()
                End If
            End If
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try

        Return MyHardgood
    End Function


    Public Sub UpdateHardgood(ByVal Hardgood As ThinHardgood)
        Dim MySQLCnn As New SqlConnection(ConnString)
        Dim MyCmd As New SqlCommand
        Dim mySQL As String

        ' Every column named below is overwritten, so a caller must pass a fully loaded hardgood.
        ' Empty properties become NULL through ToDbValue.
        mySQL = "UPDATE tblHardgoods SET"
        mySQL += " Name = @Name"
        MyCmd.Parameters.AddWithValue("@Name", ToDbValue(Hardgood.Name))
        mySQL += ", VendorId = @VendorId"
        MyCmd.Parameters.AddWithValue("@VendorId", ToDbValue(Hardgood.VendorId))
        mySQL += ", VendorCode = @VendorCode"
        MyCmd.Parameters.AddWithValue("@VendorCode", ToDbValue(Hardgood.VendorCode))
        mySQL += ", TypeId = @TypeId"
        MyCmd.Parameters.AddWithValue("@TypeId", ToDbValue(Hardgood.HardgoodType.Id))
        mySQL += ", Cost = @Cost"
        MyCmd.Parameters.AddWithValue("@Cost", ToDbValue(Hardgood.Cost))
        ' Description is compared by reference with DBNull.Value. When it holds DBNull, a literal
        ' NULL is written instead of binding a parameter.
        If Hardgood.Description Is DBNull.Value Then
            mySQL = mySQL & ", Description = NULL"
        Else
            mySQL += ", Description = @Description"
            MyCmd.Parameters.AddWithValue("@Description", ToDbValue(Hardgood.Description))
        End If
        ' The transfer time comes from the database server's clock, not from the caller's machine.
        mySQL = mySQL & ", DateTransferred = GETDATE()"

        ' Rows are matched by ForeignId and OwnerCompanyId, the same pair that GetHardgoodExternal
        ' uses. The row count from ExecuteNonQuery is not checked, so when no row matches, the
        ' method returns without error.
        mySQL += " WHERE ForeignId = @ForeignId"
        MyCmd.Parameters.AddWithValue("@ForeignId", ToDbValue(Hardgood.ForeignId))
        mySQL += " AND OwnerCompanyId = @OwnerCompanyId"
        MyCmd.Parameters.AddWithValue("@OwnerCompanyId", ToDbValue(Hardgood.OwnerId))

        Try
            ' Here Open is inside the Try, so a failure to connect also passes through the Finally
            ' cleanup.
            MySQLCnn.Open()
            MyCmd.Connection = MySQLCnn
            MyCmd.CommandType = CommandType.Text

            MyCmd.CommandText = mySQL
            MyCmd.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            MySQLCnn.Close()
            MyCmd.Dispose()
            MySQLCnn.Dispose()
        End Try
    End Sub


    Public Function InsertHardgood(ByVal Hardgood As ThinHardgood) As Integer
        Dim HardgoodId As Integer
        Dim MySQLCnn As New SqlConnection(ConnString)
        Dim MyCmd As New SqlCommand
        Try
            MySQLCnn.Open()
            MyCmd.Connection = MySQLCnn
            MyCmd.CommandType = CommandType.Text

            ' The new key is taken from the base class before the INSERT and written into the
            ' statement as a literal. It is also the method's return value.
            HardgoodId = MyBase.GetNextID("tblHardgoods", "HardgoodId")
            Dim mySQL As String
            ' The VALUES list below must follow this column order: Name, TypeId, VendorId,
            ' VendorCode, Description, Cost, DateTransferred, ForeignId, OwnerCompanyId. CompanyId
            ' is always written as 0.
            mySQL = "INSERT INTO tblHardgoods (CompanyId, HardgoodId, Name, TypeId, VendorId, VendorCode"
            mySQL = mySQL & ", Description, Cost, DateTransferred,ForeignId, OwnerCompanyId) VALUES "
            mySQL += "( 0, " + HardgoodId.ToString + ", @Name"
            MyCmd.Parameters.AddWithValue("@Name", ToDbValue(Hardgood.Name))
            mySQL += ", @TypeId"
            MyCmd.Parameters.AddWithValue("@TypeId", ToDbValue(Hardgood.HardgoodType.Id))
            mySQL += ", @VendorId"
            MyCmd.Parameters.AddWithValue("@VendorId", ToDbValue(Hardgood.VendorId))
            mySQL += ", @VendorCode"
            MyCmd.Parameters.AddWithValue("@VendorCode", ToDbValue(Hardgood.VendorCode))
            ' Keeps the Description slot in the VALUES list even when no parameter is bound, so
            ' the value count still matches the column list.
            If Hardgood.Description Is DBNull.Value Then
                mySQL = mySQL & ", NULL"
            Else
                mySQL += ", @Description"
                MyCmd.Parameters.AddWithValue("@Description", ToDbValue(Hardgood.Description))
            End If
            mySQL += ", @Cost"
            MyCmd.Parameters.AddWithValue("@Cost", ToDbValue(Hardgood.Cost))
            mySQL = mySQL & ", GETDATE()"
            mySQL += ", @ForeignId"
            ' -1 marks a hardgood with no foreign id and is stored as NULL. IIf evaluates both
            ' branches, but ToDbValue has no side effects, so this is harmless.
            MyCmd.Parameters.AddWithValue("@ForeignId", IIf(Hardgood.ForeignId <> -1, ToDbValue(Hardgood.ForeignId), DBNull.Value))
            mySQL += ", @OwnerCompanyId"
            ' The owner company follows the same rule: -1 becomes NULL and any other id is stored
            ' as given.
            MyCmd.Parameters.AddWithValue("@OwnerCompanyId", IIf(Hardgood.OwnerId <> -1, ToDbValue(Hardgood.OwnerId), DBNull.Value))
            mySQL &= ")"

            MyCmd.CommandText = mySQL
            MyCmd.ExecuteNonQuery()

        Catch ex As Exception
            Throw ex
        Finally
            MySQLCnn.Close()
            MyCmd.Dispose()
            MySQLCnn.Dispose()
        End Try

        ' The id is returned only when the INSERT succeeded. Any failure is raised from the Catch
        ' instead.
        Return HardgoodId
    End Function

    ''' <summary>
    ''' Returns Nothing when no row has this id; a failed read throws. The type name is always set
    ''' to "Cardboard".
    ''' </summary>
    Public Function GetCardboard(ByVal CardboardId As Integer) As Cardboard
        Dim Connection As SqlConnection = New SqlConnection(ConnString)
        Dim Command As SqlCommand = New SqlCommand
        Dim Reader As IDataReader = Nothing
        Dim mySQL As String = ""


        ' This has the same shape as GetHardgood, but it reads tblCardboards by CardboardId and
        ' loads the row with LoadCardboard.
        mySQL = " SELECT  * from tblCardboards"
        mySQL = mySQL & " WHERE CardboardId = " + CardboardId.ToString

        Connection.Open()
        Command.Connection = Connection

        Command.CommandText = mySQL

        Dim MyCardboard As Cardboard
        Try
            Reader = Command.ExecuteReader()
            If Reader.Read Then
                ' LoadCardboard reads the current row, so it runs only after Read has returned
                ' True.
                MyCardboard = LoadCardboard(Reader)
                MyCardboard.HardgoodType.Name = "Cardboard"
            Else
                MyCardboard = Nothing
            End If
        Catch ex As Exception
            Throw
        Finally
            If Not Reader Is Nothing Then
                If Not Reader.IsClosed Then
                    Reader.Close()
                    Reader.Dispose()
                End If
            End If
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try

        Return MyCardboard
    End Function

    Public Function GetCardboardExternal(ByVal Cardboard As Cardboard) As Cardboard
        Dim MyCardboard As Cardboard
        Dim Connection As SqlConnection = New SqlConnection(ConnString)
        Dim Command As SqlCommand = New SqlCommand
        Dim Reader As IDataReader = Nothing
        ' Looks up a cardboard by its owner-company and foreign-id pair, like GetHardgoodExternal.
        ' A new object is returned.
        Dim mySQL As String = "Select * from tblCardboards WHERE OwnerCompanyId = " & Cardboard.OwnerId.ToString
        mySQL = mySQL & " AND ForeignId = " & Cardboard.ForeignId.ToString
        Connection.Open()
        Command.Connection = Connection

        Command.CommandText = mySQL
        Try
            Reader = Command.ExecuteReader()
            If Reader.Read Then
                MyCardboard = LoadCardboard(Reader)
                ' An external match gets the same fixed "Cardboard" type name as GetCardboard.
                MyCardboard.HardgoodType.Name = "Cardboard"
            Else
                MyCardboard = Nothing
            End If
        Catch ex As Exception
            Throw
        Finally
            If Not Reader Is Nothing Then
                If Not Reader.IsClosed Then
                    Reader.Close()
                    Reader.Dispose()
                End If
            End If
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try

        Return MyCardboard
    End Function


    Public Function InsertCardboard(ByVal Cardboard As Cardboard) As Cardboard
        Dim CardboardId As Integer
        Dim MySQLCnn As New SqlConnection(ConnString)
        Dim MyCmd As New SqlCommand
        Try
            MySQLCnn.Open()
            MyCmd.Connection = MySQLCnn
            MyCmd.CommandType = CommandType.Text

            ' The key is reserved through the base class before the INSERT, and it is copied back
            ' onto the cardboard only after the insert succeeds.
            CardboardId = MyBase.GetNextID("tblCardboards", "CardboardId")
            Dim mySQL As String
            ' The VALUES list below must follow this column order: Name, VendorId, VendorCode,
            ' CategoryId, Cost, Width, Length, Height, Description, DateTransferred, ForeignId,
            ' OwnerCompanyId. Cardboard.Category must not be Nothing, because its Id is read.
            mySQL = "INSERT INTO tblCardboards (CompanyId, CardboardId, Name, VendorId"
            mySQL = mySQL & ", VendorCode, CategoryId, Cost, Width, Length, Height, Description, DateTransferred,ForeignId, OwnerCompanyId) VALUES"
            mySQL += "( 0, " + CardboardId.ToString + ", @Name"
            MyCmd.Parameters.AddWithValue("@Name", ToDbValue(Cardboard.Name))
            mySQL += ", @VendorId"
            MyCmd.Parameters.AddWithValue("@VendorId", ToDbValue(Cardboard.VendorId))
            mySQL += ", @VendorCode"
            MyCmd.Parameters.AddWithValue("@VendorCode", ToDbValue(Cardboard.VendorCode))
            mySQL += ", @CategoryId"
            MyCmd.Parameters.AddWithValue("@CategoryId", ToDbValue(Cardboard.Category.Id))
            mySQL += ", @Cost"
            MyCmd.Parameters.AddWithValue("@Cost", ToDbValue(Cardboard.Cost))
            mySQL += ", @Width"
            MyCmd.Parameters.AddWithValue("@Width", ToDbValue(Cardboard.Width))
            mySQL += ", @Length"
            MyCmd.Parameters.AddWithValue("@Length", ToDbValue(Cardboard.Length))
            mySQL += ", @Height"
            MyCmd.Parameters.AddWithValue("@Height", ToDbValue(Cardboard.Height))
            ' Writes a literal NULL when Description holds DBNull, so the value count still
            ' matches the column list.
            If Cardboard.Description Is DBNull.Value Then
                mySQL = mySQL & ", NULL"
            Else
                mySQL += ", @Description"
                MyCmd.Parameters.AddWithValue("@Description", ToDbValue(Cardboard.Description))
            End If

            mySQL = mySQL & ", GETDATE()"

            mySQL += ", @ForeignId"
            ' Unlike InsertHardgood, a ForeignId or OwnerId of -1 is stored as -1 here and not as
            ' NULL.
            MyCmd.Parameters.AddWithValue("@ForeignId", ToDbValue(Cardboard.ForeignId))
            mySQL += ", @OwnerCompanyId"
            MyCmd.Parameters.AddWithValue("@OwnerCompanyId", ToDbValue(Cardboard.OwnerId))
            mySQL &= ")"

            MyCmd.CommandText = mySQL
            MyCmd.ExecuteNonQuery()

            ' The caller's object is changed in place and then returned. If the INSERT throws,
            ' this line is skipped and Id keeps its old value.
            Cardboard.Id = CardboardId
        Catch ex As Exception
            Throw ex
        Finally
            MySQLCnn.Close()
            MyCmd.Dispose()
            MySQLCnn.Dispose()
        End Try

        Return Cardboard
    End Function

    ''' <summary>
    ''' AddWithValue with a Nothing value leaves the parameter without a value, and SqlClient then
    ''' reports it as not supplied. Turning Nothing into DBNull stores SQL NULL instead. Every other
    ''' value is passed on unchanged.
    ''' </summary>
    Private Shared Function ToDbValue(ByVal Value As Object) As Object
        If Value Is Nothing Then Return DBNull.Value
        Return Value
    End Function

End Class
