Imports ADODB

Module FunctionBAS

    Public LastPage As String = ""
    Public RequestedPage As String = "Login"

    Public IDPerson As Double = 2

    Public conSQL As Connection = New ADODB.ConnectionClass()
    Public ConnectionString As String = My.Settings.ConnectionString

#Region "SQL Code"

    Public Function ConnectServer() As Boolean

        ConnectServer = False

        Try

            conSQL.Close()
        Catch ex As Exception

        End Try

        Try

            conSQL = New ADODB.ConnectionClass()
            conSQL.ConnectionString = My.Settings.ConnectionString
            conSQL.CommandTimeout = 0
            conSQL.ConnectionTimeout = 0
            conSQL.Open()
            ConnectServer = True
        Catch ex As Exception
            Debug.Print(ex.Message)
        End Try

    End Function

    Public Function RecordsetCreator(ByVal SQL As String) As Recordset

        RecordsetCreator = New Recordset

        Try
            With RecordsetCreator
                .ActiveConnection = conSQL
                .CursorType = CursorTypeEnum.adOpenDynamic
                .LockType = LockTypeEnum.adLockOptimistic
                .Open(SQL, , , )
            End With
        Catch ex As Exception
            Debug.Print(ex.Message)
        End Try

    End Function

    Public Function ExecuteCommand(ByVal SQL As String) As String

        '-----------------------------------------------------------------------------------
        'Create a command object and run the SQL
        '-----------------------------------------------------------------------------------
        Dim cmdMaint As Command
        ExecuteCommand = ""

        Try
            cmdMaint = New Command
            cmdMaint.ActiveConnection = conSQL
            cmdMaint.CommandTimeout = 0
            cmdMaint.CommandText = SQL
            cmdMaint.Execute()
            cmdMaint.Cancel()

            ExecuteCommand = "OK"
        Catch ex As Exception
            Debug.Print(ex.Message)
            ExecuteCommand = ex.Message
        End Try

    End Function

    Public Function CleanString(ByVal Raw As String, Optional IsMail As Boolean = False, Optional Script As Boolean = False, Optional bCapture As Boolean = False) As String

        '------------------------------------------------------------------------------------------
        'Remove or change specific characters from the string to avoid errors in the SQL string
        '------------------------------------------------------------------------------------------
        CleanString = ""

        Try
            CleanString = Raw
            CleanString = CleanString.Replace("'", "''")
            If Script = False Then CleanString = CleanString.Replace("%", "")
            If Script = False Then CleanString = CleanString.Replace("&", "and")
            If IsMail = False Then CleanString = CleanString.Replace("?", ".")
            CleanString = CleanString.Replace(Chr(34), "")
            If bCapture = True Then CleanString = CleanString.Replace("-", "")
            CleanString = Trim(CleanString)

        Catch ex As Exception

        End Try

    End Function
#End Region

#Region "Populate Grids"

    Public Sub CreateGrid(ByVal dGrid As DataGridView, ByVal Define As String(), Optional ByVal GridType As String = "")

        '------------------------------------------------------------------------------------
        'Create the column headers in a data grid from the definitions passed in the string
        '------------------------------------------------------------------------------------
        dGrid.Rows.Clear()
        dGrid.Columns.Clear()

        With dGrid
            'Define the general look for the grid
            .GridColor = Color.LightGray
            .AllowUserToAddRows = False
            .AllowUserToDeleteRows = False
            .AllowUserToOrderColumns = False
            .AllowUserToResizeColumns = False
            .EditMode = DataGridViewEditMode.EditProgrammatically
            .RowHeadersVisible = False
            .ColumnHeadersVisible = True
            .BackgroundColor = Color.White

            .DefaultCellStyle.BackColor = Color.White
            .DefaultCellStyle.ForeColor = Color.Black
            .DefaultCellStyle.SelectionBackColor = Color.Silver
            .DefaultCellStyle.SelectionForeColor = Color.Black
            .DefaultCellStyle.Font = New Font("Arial", 6.5, FontStyle.Regular, GraphicsUnit.Point, CType(1, Byte))
            .DefaultCellStyle.Padding = New Padding(6, 0, 0, 0)
            .DefaultCellStyle.WrapMode = DataGridViewTriState.True

            .AlternatingRowsDefaultCellStyle.BackColor = Color.LightSteelBlue
            .AlternatingRowsDefaultCellStyle.ForeColor = Color.Black
            .AlternatingRowsDefaultCellStyle.SelectionBackColor = Color.Silver
            .AlternatingRowsDefaultCellStyle.SelectionForeColor = Color.Black
            .AlternatingRowsDefaultCellStyle.Font = New Font("Arial", 6.5, FontStyle.Regular, GraphicsUnit.Point, CType(1, Byte))
            .AlternatingRowsDefaultCellStyle.Padding = New Padding(6, 0, 0, 0)
            .AlternatingRowsDefaultCellStyle.WrapMode = DataGridViewTriState.True

            .SelectionMode = DataGridViewSelectionMode.FullRowSelect
            .ScrollBars = ScrollBars.Vertical

        End With

        Try

            'Add the column headers

            Dim FieldDef As String = ""

            For Each FieldDef In Define

                'Get the field name and alias from the string and create the column in the grid
                Dim Fields() As String = Split(FieldDef, ":")

                dGrid.Columns.Add(Fields(0), Fields(1))

                'If it is the last column in the grid, set it to fill the remaining space in the grid
                If dGrid.Columns.Count - 1 = Define.Length - 1 Then
                    dGrid.Columns(dGrid.Columns.Count - 1).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
                Else
                    'Otherwise set the column's width
                    dGrid.Columns(dGrid.Columns.Count - 1).Width = Fields(2)
                End If

                dGrid.Columns(dGrid.Columns.Count - 1).Visible = Fields(3)

            Next

            dGrid.Tag = GridType

        Catch ex As Exception
            Debug.Print(ex.Message)
        End Try

    End Sub

    Public Function GridDefinitions(ByVal State As String) As String()

        '-------------------------------------------------
        'Get the definitions for different lookup grids
        '-------------------------------------------------
        Try

            Select Case State
                Case "Devices"
                    GridDefinitions = {
                        "xID:ID:80:False",
                        "xClass:Type of device:250:True",
                        "xBrand:Brand or manufacturer:250:True",
                        "xQty:Number of devices:130:True"}
                Case "Costing"
                    GridDefinitions = {
                        "xID:ID:80:False",
                        "xDescription:I'm paying for ...:200:True",
                        "xOnceOff:Once off cost:90:True",
                        "xRecurring:Recurring cost:90:True"}
            End Select


        Catch ex As Exception

        End Try

    End Function

    Public Function PopulateGrid(ByVal dGrid As DataGridView, ByVal SQL As String,
                                  Optional ByVal Big As Boolean = False, Optional ByVal Literal As Boolean = False, Optional ByVal Update As Boolean = False) As Boolean
        '----------------------------------------------------------------------------------
        'Populate a data grid from a table
        '----------------------------------------------------------------------------------
        PopulateGrid = False

        Try

            Dim rs As Recordset = RecordsetCreator(SQL)

            If rs.EOF = False Then

                Dim idx As Integer = 0

                Do While rs.EOF = False

                    Dim Found As Boolean = False
                    Dim Data(rs.Fields.Count - 1) As String

                    For idx = 0 To rs.Fields.Count - 1

                        Try

                            Data(idx) = rs.Fields(idx).Value

                            If rs.Fields(idx).Name.ToUpper.Contains("TIME") Then
                                Data(idx) = Format(CDate(rs.Fields(idx).Value), "HH:mm:ss")
                            End If

                            If Data(idx) = "False" Then

                                If Literal = True Then
                                    Data(idx) = "No"
                                Else
                                    Data(idx) = ""
                                End If

                            End If

                            If Data(idx) = "True" Then Data(idx) = "Yes"

                        Catch ex As Exception
                            Debug.Print(ex.Message)
                        End Try

                    Next

                    Dim iRow As Integer = 0

                    For iRow = 0 To dGrid.RowCount - 1

                        If dGrid.Rows(iRow).Cells(0).Value = Data(0) Then
                            Found = True
                            For idx = 0 To rs.Fields.Count - 1
                                dGrid.Rows(iRow).Cells(idx).Value = Data(idx)
                            Next
                            Exit For
                        End If

                    Next

                    'Add a row if it isn't already present for appending
                    If Found = False Then
                        If Update = False Then
                            dGrid.Rows.Add(Data)
                            If Big = True Then dGrid.Rows(dGrid.RowCount - 1).Height = dGrid.Rows(dGrid.RowCount - 1).Height * 3
                        Else
                            dGrid.Rows.Insert(0, Data)
                            If Big = True Then dGrid.Rows(0).Height = dGrid.Rows(0).Height * 3
                        End If
                    End If

                    'Move to the next record in the recordset
                    rs.MoveNext()

                Loop

                PopulateGrid = True

            End If

            rs.Close()

        Catch ex As Exception
            Debug.Print(ex.Message)
        End Try


    End Function
#End Region

#Region "Populate Combo"
    Public Sub CreateGridCombo(ByVal Target As DataGridViewComboBoxCell, ByVal SQL As String, ByVal FieldName As String)

        'Create a datagrid combo from a recordset
        Try

            'Retrieve the data to create the combo from a lookup table
            Dim rs As Recordset = RecordsetCreator(SQL)

            If rs.EOF = False Then

                'Loop through the records
                Do While rs.EOF = False

                    'Fill the combo
                    Target.Items.Add(rs.Fields(FieldName).Value)

                    'Move to the next record in the recordset
                    rs.MoveNext()

                Loop

            End If

            'Close the rs
            rs.Close()


        Catch ex As Exception
            Debug.Print(ex.Message)
        End Try

    End Sub

    Public Sub CreateCombo(ByVal Target As ComboBox, ByVal SQL As String, ByVal FieldName As String)


        'Create a combo from a lookup table
        Try

            'Retrieve the data to create the combo from a lookup table
            Dim rs As Recordset = RecordsetCreator(SQL)

            If rs.EOF = False Then

                'Loop through the records
                Do While rs.EOF = False

                    'Fill the combo
                    Target.Items.Add(rs.Fields(FieldName).Value)

                    'Move to the next record in the recordset
                    rs.MoveNext()

                Loop

            End If

            'Close the rs
            rs.Close()


        Catch ex As Exception
            Debug.Print(ex.Message)
        End Try

    End Sub
#End Region

#Region "Retrieve Data"

    Public Function RetrieveValue(ByVal TableName As String,
                                   ByVal FieldName As String,
                                   ByVal KeyField As String,
                                   ByVal Criteria As String) As String


        '-----------------------------------------------------
        'Retrieve a field value from a specific table
        '-----------------------------------------------------
        RetrieveValue = ""

        Try

            Criteria = CleanString(Criteria)

            'Establish the SQL to find the lookup value
            Dim SQL As String = "Select * From " & TableName & " Where " & FieldName & " = '" & Criteria & "'"

            'Retrieve the data from the table
            Dim rs As Recordset = RecordsetCreator(SQL)

            'Take the key value of the record found
            If rs.EOF = False Then RetrieveValue = rs.Fields(KeyField).Value

            'Close the rs
            rs.Close()

            If RetrieveValue = "" Then
                RetrieveValue = "0"
            End If

        Catch ex As Exception
            fNode.Feedback("Error 8091: " & ex.Message)
            Exit Function
        End Try


    End Function

    Public Function RetrieveData(ByVal SQL As String, ByVal FieldName As String,
                                  Optional ByVal bDate As Boolean = False, Optional ByVal bTime As Boolean = False) As String

        '-----------------------------------------------------
        'Retrieve a single field value
        '-----------------------------------------------------
        RetrieveData = ""

        Try

            'Open a recordset for the SQL
            Dim rs As Recordset = RecordsetCreator(SQL)

            'Check to see that there was a record returned
            If rs.EOF = False Then

                'Determine the datatype and return as a string
                If bDate = True Then
                    RetrieveData = Format(CDate(rs.Fields(FieldName).Value), "dd/MM/yyyy")
                Else

                    If bTime = True Then
                        RetrieveData = Format(CDate(rs.Fields(FieldName).Value), "dd/MM/yyyy HH:mm:ss")
                    Else
                        RetrieveData = rs.Fields(FieldName).Value
                    End If

                End If

            End If

            'Close the rs
            rs.Close()

            If RetrieveData = "" Then RetrieveData = 0

        Catch ex As Exception
            fNode.Feedback("Error 8091: " & ex.Message)
            Exit Function
        End Try

    End Function

    Public Function RetrieveValueWithInput(ByVal TableName As String,
                                           ByVal FieldName As String,
                                           ByVal KeyField As String,
                                           ByVal Criteria As String) As String


        '-----------------------------------------------------
        'Retrieve a value from a table or insert the new value
        '-----------------------------------------------------

        RetrieveValueWithInput = ""

        Try

            Criteria = CleanString(Criteria)

            If Criteria <> "" Then

                'Establish the SQL to find the lookup value
                Dim SQL As String = "Select * From " & TableName & " Where " & FieldName & " = '" & Criteria & "'"

                'Retrieve the data from the table
                Dim rs As Recordset = RecordsetCreator(SQL)

                If rs.EOF = True Then
                    ExecuteCommand("Insert Into " & TableName & " (" & FieldName & ") Values ('" & Criteria & "')")
                    rs.Close()
                    rs = RecordsetCreator(SQL)
                End If

                RetrieveValueWithInput = rs.Fields(KeyField).Value

                'Close the rs
                rs.Close()

            End If


        Catch ex As Exception
            fNode.Feedback("Error F-300: " & ex.Message)
        End Try

    End Function


#End Region


End Module
