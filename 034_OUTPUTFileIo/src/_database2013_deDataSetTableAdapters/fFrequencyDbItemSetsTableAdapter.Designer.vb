Namespace _database2013_deDataSetTableAdapters
    
    '''<summary>
    '''Represents the connection and commands used to retrieve and save data.
    '''</summary>
    <Global.System.ComponentModel.DesignerCategoryAttribute("code"),  _
     Global.System.ComponentModel.ToolboxItem(true),  _
     Global.System.ComponentModel.DataObjectAttribute(true),  _
     Global.System.ComponentModel.DesignerAttribute("Microsoft.VSDesigner.DataSource.Design.TableAdapterDesigner, Microsoft.VSDesigner"& _ 
        ", Version=10.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a"),  _
     Global.System.ComponentModel.Design.HelpKeywordAttribute("vs.data.TableAdapter")>  _
    Partial Public Class fFrequencyDbItemSetsTableAdapter
        Inherits Global.System.ComponentModel.Component
        
        Private WithEvents _adapter As Global.Microsoft.SqlServerCe.Client.SqlCeDataAdapter
        
        Private _connection As Global.Microsoft.SqlServerCe.Client.SqlCeConnection
        
        Private _transaction As Global.Microsoft.SqlServerCe.Client.SqlCeTransaction
        
        Private _commandCollection() As Global.Microsoft.SqlServerCe.Client.SqlCeCommand
        
        Private _clearBeforeFill As Boolean
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
        Public Sub New()
            MyBase.New
            Me.ClearBeforeFill = true
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
        Protected Friend ReadOnly Property Adapter() As Global.Microsoft.SqlServerCe.Client.SqlCeDataAdapter
            Get
                If (Me._adapter Is Nothing) Then
                    Me.InitAdapter
                End If
                Return Me._adapter
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
        Friend Property Connection() As Global.Microsoft.SqlServerCe.Client.SqlCeConnection
            Get
                If (Me._connection Is Nothing) Then
                    Me.InitConnection
                End If
                Return Me._connection
            End Get
            Set
                Me._connection = value
                If (Not (Me.Adapter.InsertCommand) Is Nothing) Then
                    Me.Adapter.InsertCommand.Connection = value
                End If
                If (Not (Me.Adapter.DeleteCommand) Is Nothing) Then
                    Me.Adapter.DeleteCommand.Connection = value
                End If
                If (Not (Me.Adapter.UpdateCommand) Is Nothing) Then
                    Me.Adapter.UpdateCommand.Connection = value
                End If
                Dim i As Integer = 0
                Do While (i < Me.CommandCollection.Length)
                    If (Not (Me.CommandCollection(i)) Is Nothing) Then
                        CType(Me.CommandCollection(i),Global.Microsoft.SqlServerCe.Client.SqlCeCommand).Connection = value
                    End If
                    i = (i + 1)
                Loop
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
        Friend Property Transaction() As Global.Microsoft.SqlServerCe.Client.SqlCeTransaction
            Get
                Return Me._transaction
            End Get
            Set
                Me._transaction = value
                Dim i As Integer = 0
                Do While (i < Me.CommandCollection.Length)
                    Me.CommandCollection(i).Transaction = Me._transaction
                    i = (i + 1)
                Loop
                If ((Not (Me.Adapter) Is Nothing)  _
                            AndAlso (Not (Me.Adapter.DeleteCommand) Is Nothing)) Then
                    Me.Adapter.DeleteCommand.Transaction = Me._transaction
                End If
                If ((Not (Me.Adapter) Is Nothing)  _
                            AndAlso (Not (Me.Adapter.InsertCommand) Is Nothing)) Then
                    Me.Adapter.InsertCommand.Transaction = Me._transaction
                End If
                If ((Not (Me.Adapter) Is Nothing)  _
                            AndAlso (Not (Me.Adapter.UpdateCommand) Is Nothing)) Then
                    Me.Adapter.UpdateCommand.Transaction = Me._transaction
                End If
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
        Protected ReadOnly Property CommandCollection() As Global.Microsoft.SqlServerCe.Client.SqlCeCommand()
            Get
                If (Me._commandCollection Is Nothing) Then
                    Me.InitCommandCollection
                End If
                Return Me._commandCollection
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
        Public Property ClearBeforeFill() As Boolean
            Get
                Return Me._clearBeforeFill
            End Get
            Set
                Me._clearBeforeFill = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
        Private Sub InitAdapter()
            Me._adapter = New Global.Microsoft.SqlServerCe.Client.SqlCeDataAdapter()
            Dim tableMapping As Global.System.Data.Common.DataTableMapping = New Global.System.Data.Common.DataTableMapping()
            tableMapping.SourceTable = "Table"
            tableMapping.DataSetTable = "fFrequencyDbItemSets"
            tableMapping.ColumnMappings.Add("Id", "Id")
            tableMapping.ColumnMappings.Add("IsVisible", "IsVisible")
            tableMapping.ColumnMappings.Add("IsSelected", "IsSelected")
            tableMapping.ColumnMappings.Add("IsRunning", "IsRunning")
            tableMapping.ColumnMappings.Add("Frequency", "Frequency")
            tableMapping.ColumnMappings.Add("WobblePercent", "WobblePercent")
            tableMapping.ColumnMappings.Add("EnvelopeActive", "EnvelopeActive")
            tableMapping.ColumnMappings.Add("PowerPercent", "PowerPercent")
            tableMapping.ColumnMappings.Add("Time", "Time")
            tableMapping.ColumnMappings.Add("WaveForm", "WaveForm")
            tableMapping.ColumnMappings.Add("MeasureValuePercent", "MeasureValuePercent")
            tableMapping.ColumnMappings.Add("fSimpleItemSet_Id", "fSimpleItemSet_Id")
            Me._adapter.TableMappings.Add(tableMapping)
            Me._adapter.DeleteCommand = New Global.Microsoft.SqlServerCe.Client.SqlCeCommand()
            Me._adapter.DeleteCommand.Connection = Me.Connection
            Me._adapter.DeleteCommand.CommandText = "DELETE FROM [fFrequencyDbItemSets] WHERE (([Id] = @Original_Id))"
            Me._adapter.DeleteCommand.CommandType = Global.System.Data.CommandType.Text
            Dim param As Global.Microsoft.SqlServerCe.Client.SqlCeParameter = New Global.Microsoft.SqlServerCe.Client.SqlCeParameter()
            param.ParameterName = "@Original_Id"
            param.DbType = Global.System.Data.DbType.Int32
            param.IsNullable = true
            param.SourceColumn = "Id"
            param.SourceVersion = Global.System.Data.DataRowVersion.Original
            Me._adapter.DeleteCommand.Parameters.Add(param)
            Me._adapter.InsertCommand = New Global.Microsoft.SqlServerCe.Client.SqlCeCommand()
            Me._adapter.InsertCommand.Connection = Me.Connection
            Me._adapter.InsertCommand.CommandText = "INSERT INTO [fFrequencyDbItemSets] ([IsVisible], [IsSelected], [IsRunning], [Freq"& _ 
                "uency], [WobblePercent], [EnvelopeActive], [PowerPercent], [Time], [WaveForm], ["& _ 
                "MeasureValuePercent], [fSimpleItemSet_Id]) VALUES (@IsVisible, @IsSelected, @IsR"& _ 
                "unning, @Frequency, @WobblePercent, @EnvelopeActive, @PowerPercent, @Time, @Wave"& _ 
                "Form, @MeasureValuePercent, @fSimpleItemSet_Id)"
            Me._adapter.InsertCommand.CommandType = Global.System.Data.CommandType.Text
            param = New Global.Microsoft.SqlServerCe.Client.SqlCeParameter()
            param.ParameterName = "@IsVisible"
            param.DbType = Global.System.Data.DbType.Boolean
            param.IsNullable = true
            param.SourceColumn = "IsVisible"
            Me._adapter.InsertCommand.Parameters.Add(param)
            param = New Global.Microsoft.SqlServerCe.Client.SqlCeParameter()
            param.ParameterName = "@IsSelected"
            param.DbType = Global.System.Data.DbType.Boolean
            param.IsNullable = true
            param.SourceColumn = "IsSelected"
            Me._adapter.InsertCommand.Parameters.Add(param)
            param = New Global.Microsoft.SqlServerCe.Client.SqlCeParameter()
            param.ParameterName = "@IsRunning"
            param.DbType = Global.System.Data.DbType.Boolean
            param.IsNullable = true
            param.SourceColumn = "IsRunning"
            Me._adapter.InsertCommand.Parameters.Add(param)
            param = New Global.Microsoft.SqlServerCe.Client.SqlCeParameter()
            param.ParameterName = "@Frequency"
            param.DbType = Global.System.Data.DbType.Double
            param.IsNullable = true
            param.SourceColumn = "Frequency"
            Me._adapter.InsertCommand.Parameters.Add(param)
            param = New Global.Microsoft.SqlServerCe.Client.SqlCeParameter()
            param.ParameterName = "@WobblePercent"
            param.DbType = Global.System.Data.DbType.Double
            param.IsNullable = true
            param.SourceColumn = "WobblePercent"
            Me._adapter.InsertCommand.Parameters.Add(param)
            param = New Global.Microsoft.SqlServerCe.Client.SqlCeParameter()
            param.ParameterName = "@EnvelopeActive"
            param.DbType = Global.System.Data.DbType.Boolean
            param.IsNullable = true
            param.SourceColumn = "EnvelopeActive"
            Me._adapter.InsertCommand.Parameters.Add(param)
            param = New Global.Microsoft.SqlServerCe.Client.SqlCeParameter()
            param.ParameterName = "@PowerPercent"
            param.DbType = Global.System.Data.DbType.Double
            param.IsNullable = true
            param.SourceColumn = "PowerPercent"
            Me._adapter.InsertCommand.Parameters.Add(param)
            param = New Global.Microsoft.SqlServerCe.Client.SqlCeParameter()
            param.ParameterName = "@Time"
            param.DbType = Global.System.Data.DbType.Int64
            param.IsNullable = true
            param.SourceColumn = "Time"
            Me._adapter.InsertCommand.Parameters.Add(param)
            param = New Global.Microsoft.SqlServerCe.Client.SqlCeParameter()
            param.ParameterName = "@WaveForm"
            param.DbType = Global.System.Data.DbType.Int32
            param.IsNullable = true
            param.SourceColumn = "WaveForm"
            Me._adapter.InsertCommand.Parameters.Add(param)
            param = New Global.Microsoft.SqlServerCe.Client.SqlCeParameter()
            param.ParameterName = "@MeasureValuePercent"
            param.DbType = Global.System.Data.DbType.Double
            param.IsNullable = true
            param.SourceColumn = "MeasureValuePercent"
            Me._adapter.InsertCommand.Parameters.Add(param)
            param = New Global.Microsoft.SqlServerCe.Client.SqlCeParameter()
            param.ParameterName = "@fSimpleItemSet_Id"
            param.DbType = Global.System.Data.DbType.Int32
            param.IsNullable = true
            param.SourceColumn = "fSimpleItemSet_Id"
            Me._adapter.InsertCommand.Parameters.Add(param)
            Me._adapter.UpdateCommand = New Global.Microsoft.SqlServerCe.Client.SqlCeCommand()
            Me._adapter.UpdateCommand.Connection = Me.Connection
            Me._adapter.UpdateCommand.CommandText = "UPDATE [fFrequencyDbItemSets] SET [IsVisible] = @IsVisible, [IsSelected] = @IsSel"& _ 
                "ected, [IsRunning] = @IsRunning, [Frequency] = @Frequency, [WobblePercent] = @Wo"& _ 
                "bblePercent, [EnvelopeActive] = @EnvelopeActive, [PowerPercent] = @PowerPercent,"& _ 
                " [Time] = @Time, [WaveForm] = @WaveForm, [MeasureValuePercent] = @MeasureValuePe"& _ 
                "rcent, [fSimpleItemSet_Id] = @fSimpleItemSet_Id WHERE (([Id] = @Original_Id))"
            Me._adapter.UpdateCommand.CommandType = Global.System.Data.CommandType.Text
            param = New Global.Microsoft.SqlServerCe.Client.SqlCeParameter()
            param.ParameterName = "@IsVisible"
            param.DbType = Global.System.Data.DbType.Boolean
            param.IsNullable = true
            param.SourceColumn = "IsVisible"
            Me._adapter.UpdateCommand.Parameters.Add(param)
            param = New Global.Microsoft.SqlServerCe.Client.SqlCeParameter()
            param.ParameterName = "@IsSelected"
            param.DbType = Global.System.Data.DbType.Boolean
            param.IsNullable = true
            param.SourceColumn = "IsSelected"
            Me._adapter.UpdateCommand.Parameters.Add(param)
            param = New Global.Microsoft.SqlServerCe.Client.SqlCeParameter()
            param.ParameterName = "@IsRunning"
            param.DbType = Global.System.Data.DbType.Boolean
            param.IsNullable = true
            param.SourceColumn = "IsRunning"
            Me._adapter.UpdateCommand.Parameters.Add(param)
            param = New Global.Microsoft.SqlServerCe.Client.SqlCeParameter()
            param.ParameterName = "@Frequency"
            param.DbType = Global.System.Data.DbType.Double
            param.IsNullable = true
            param.SourceColumn = "Frequency"
            Me._adapter.UpdateCommand.Parameters.Add(param)
            param = New Global.Microsoft.SqlServerCe.Client.SqlCeParameter()
            param.ParameterName = "@WobblePercent"
            param.DbType = Global.System.Data.DbType.Double
            param.IsNullable = true
            param.SourceColumn = "WobblePercent"
            Me._adapter.UpdateCommand.Parameters.Add(param)
            param = New Global.Microsoft.SqlServerCe.Client.SqlCeParameter()
            param.ParameterName = "@EnvelopeActive"
            param.DbType = Global.System.Data.DbType.Boolean
            param.IsNullable = true
            param.SourceColumn = "EnvelopeActive"
            Me._adapter.UpdateCommand.Parameters.Add(param)
            param = New Global.Microsoft.SqlServerCe.Client.SqlCeParameter()
            param.ParameterName = "@PowerPercent"
            param.DbType = Global.System.Data.DbType.Double
            param.IsNullable = true
            param.SourceColumn = "PowerPercent"
            Me._adapter.UpdateCommand.Parameters.Add(param)
            param = New Global.Microsoft.SqlServerCe.Client.SqlCeParameter()
            param.ParameterName = "@Time"
            param.DbType = Global.System.Data.DbType.Int64
            param.IsNullable = true
            param.SourceColumn = "Time"
            Me._adapter.UpdateCommand.Parameters.Add(param)
            param = New Global.Microsoft.SqlServerCe.Client.SqlCeParameter()
            param.ParameterName = "@WaveForm"
            param.DbType = Global.System.Data.DbType.Int32
            param.IsNullable = true
            param.SourceColumn = "WaveForm"
            Me._adapter.UpdateCommand.Parameters.Add(param)
            param = New Global.Microsoft.SqlServerCe.Client.SqlCeParameter()
            param.ParameterName = "@MeasureValuePercent"
            param.DbType = Global.System.Data.DbType.Double
            param.IsNullable = true
            param.SourceColumn = "MeasureValuePercent"
            Me._adapter.UpdateCommand.Parameters.Add(param)
            param = New Global.Microsoft.SqlServerCe.Client.SqlCeParameter()
            param.ParameterName = "@fSimpleItemSet_Id"
            param.DbType = Global.System.Data.DbType.Int32
            param.IsNullable = true
            param.SourceColumn = "fSimpleItemSet_Id"
            Me._adapter.UpdateCommand.Parameters.Add(param)
            param = New Global.Microsoft.SqlServerCe.Client.SqlCeParameter()
            param.ParameterName = "@Original_Id"
            param.DbType = Global.System.Data.DbType.Int32
            param.IsNullable = true
            param.SourceColumn = "Id"
            param.SourceVersion = Global.System.Data.DataRowVersion.Original
            Me._adapter.UpdateCommand.Parameters.Add(param)
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
        Private Sub InitConnection()
            Me._connection = New Global.Microsoft.SqlServerCe.Client.SqlCeConnection()
            Me._connection.ConnectionString = Global.OUTPUT___FileIo.My.MySettings.Default.database2013_deConnectionString
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
        Private Sub InitCommandCollection()
            Me._commandCollection = New Global.Microsoft.SqlServerCe.Client.SqlCeCommand(0) {}
            Me._commandCollection(0) = New Global.Microsoft.SqlServerCe.Client.SqlCeCommand()
            Me._commandCollection(0).Connection = Me.Connection
            Me._commandCollection(0).CommandText = "SELECT [Id], [IsVisible], [IsSelected], [IsRunning], [Frequency], [WobblePercent]"& _ 
                ", [EnvelopeActive], [PowerPercent], [Time], [WaveForm], [MeasureValuePercent], [f"& _ 
                "SimpleItemSet_Id] FROM [fFrequencyDbItemSets]"
            Me._commandCollection(0).CommandType = Global.System.Data.CommandType.Text
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0"),  _
         Global.System.ComponentModel.Design.HelpKeywordAttribute("vs.data.TableAdapter"),  _
         Global.System.ComponentModel.DataObjectMethodAttribute(Global.System.ComponentModel.DataObjectMethodType.Fill, true)>  _
        Public Overloads Overridable Function Fill(ByVal dataTable As _database2013_deDataSet.fFrequencyDbItemSetsDataTable) As Integer
            Me.Adapter.SelectCommand = Me.CommandCollection(0)
            If (Me.ClearBeforeFill = true) Then
                dataTable.Clear
            End If
            Dim returnValue As Integer = Me.Adapter.Fill(dataTable)
            Return returnValue
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0"),  _
         Global.System.ComponentModel.Design.HelpKeywordAttribute("vs.data.TableAdapter"),  _
         Global.System.ComponentModel.DataObjectMethodAttribute(Global.System.ComponentModel.DataObjectMethodType.[Select], true)>  _
        Public Overloads Overridable Function GetData() As _database2013_deDataSet.fFrequencyDbItemSetsDataTable
            Me.Adapter.SelectCommand = Me.CommandCollection(0)
            Dim dataTable As _database2013_deDataSet.fFrequencyDbItemSetsDataTable = New _database2013_deDataSet.fFrequencyDbItemSetsDataTable()
            Me.Adapter.Fill(dataTable)
            Return dataTable
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0"),  _
         Global.System.ComponentModel.Design.HelpKeywordAttribute("vs.data.TableAdapter")>  _
        Public Overloads Overridable Function Update(ByVal dataTable As _database2013_deDataSet.fFrequencyDbItemSetsDataTable) As Integer
            Return Me.Adapter.Update(dataTable)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0"),  _
         Global.System.ComponentModel.Design.HelpKeywordAttribute("vs.data.TableAdapter")>  _
        Public Overloads Overridable Function Update(ByVal dataSet As _database2013_deDataSet) As Integer
            Return Me.Adapter.Update(dataSet, "fFrequencyDbItemSets")
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0"),  _
         Global.System.ComponentModel.Design.HelpKeywordAttribute("vs.data.TableAdapter")>  _
        Public Overloads Overridable Function Update(ByVal dataRow As Global.System.Data.DataRow) As Integer
            Return Me.Adapter.Update(New Global.System.Data.DataRow() {dataRow})
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0"),  _
         Global.System.ComponentModel.Design.HelpKeywordAttribute("vs.data.TableAdapter")>  _
        Public Overloads Overridable Function Update(ByVal dataRows() As Global.System.Data.DataRow) As Integer
            Return Me.Adapter.Update(dataRows)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0"),  _
         Global.System.ComponentModel.Design.HelpKeywordAttribute("vs.data.TableAdapter"),  _
         Global.System.ComponentModel.DataObjectMethodAttribute(Global.System.ComponentModel.DataObjectMethodType.Delete, true)>  _
        Public Overloads Overridable Function Delete(ByVal Original_Id As Integer) As Integer
            Me.Adapter.DeleteCommand.Parameters(0).Value = CType(Original_Id,Integer)
            Dim previousConnectionState As Global.System.Data.ConnectionState = Me.Adapter.DeleteCommand.Connection.State
            If ((Me.Adapter.DeleteCommand.Connection.State And Global.System.Data.ConnectionState.Open)  _
                        <> Global.System.Data.ConnectionState.Open) Then
                Me.Adapter.DeleteCommand.Connection.Open
            End If
            Try 
                Dim returnValue As Integer = Me.Adapter.DeleteCommand.ExecuteNonQuery
                Return returnValue
            Finally
                If (previousConnectionState = Global.System.Data.ConnectionState.Closed) Then
                    Me.Adapter.DeleteCommand.Connection.Close
                End If
            End Try
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0"),  _
         Global.System.ComponentModel.Design.HelpKeywordAttribute("vs.data.TableAdapter"),  _
         Global.System.ComponentModel.DataObjectMethodAttribute(Global.System.ComponentModel.DataObjectMethodType.Insert, true)>  _
        Public Overloads Overridable Function Insert(ByVal IsVisible As Global.System.Nullable(Of Boolean), ByVal IsSelected As Global.System.Nullable(Of Boolean), ByVal IsRunning As Global.System.Nullable(Of Boolean), ByVal Frequency As Global.System.Nullable(Of Double), ByVal WobblePercent As Global.System.Nullable(Of Double), ByVal EnvelopeActive As Global.System.Nullable(Of Boolean), ByVal PowerPercent As Global.System.Nullable(Of Double), ByVal Time As Global.System.Nullable(Of Long), ByVal WaveForm As Global.System.Nullable(Of Integer), ByVal MeasureValuePercent As Global.System.Nullable(Of Double), ByVal fSimpleItemSet_Id As Integer) As Integer
            If (IsVisible.HasValue = true) Then
                Me.Adapter.InsertCommand.Parameters(0).Value = CType(IsVisible.Value,Boolean)
            Else
                Me.Adapter.InsertCommand.Parameters(0).Value = Global.System.DBNull.Value
            End If
            If (IsSelected.HasValue = true) Then
                Me.Adapter.InsertCommand.Parameters(1).Value = CType(IsSelected.Value,Boolean)
            Else
                Me.Adapter.InsertCommand.Parameters(1).Value = Global.System.DBNull.Value
            End If
            If (IsRunning.HasValue = true) Then
                Me.Adapter.InsertCommand.Parameters(2).Value = CType(IsRunning.Value,Boolean)
            Else
                Me.Adapter.InsertCommand.Parameters(2).Value = Global.System.DBNull.Value
            End If
            If (Frequency.HasValue = true) Then
                Me.Adapter.InsertCommand.Parameters(3).Value = CType(Frequency.Value,Double)
            Else
                Me.Adapter.InsertCommand.Parameters(3).Value = Global.System.DBNull.Value
            End If
            If (WobblePercent.HasValue = true) Then
                Me.Adapter.InsertCommand.Parameters(4).Value = CType(WobblePercent.Value,Double)
            Else
                Me.Adapter.InsertCommand.Parameters(4).Value = Global.System.DBNull.Value
            End If
            If (EnvelopeActive.HasValue = true) Then
                Me.Adapter.InsertCommand.Parameters(5).Value = CType(EnvelopeActive.Value,Boolean)
            Else
                Me.Adapter.InsertCommand.Parameters(5).Value = Global.System.DBNull.Value
            End If
            If (PowerPercent.HasValue = true) Then
                Me.Adapter.InsertCommand.Parameters(6).Value = CType(PowerPercent.Value,Double)
            Else
                Me.Adapter.InsertCommand.Parameters(6).Value = Global.System.DBNull.Value
            End If
            If (Time.HasValue = true) Then
                Me.Adapter.InsertCommand.Parameters(7).Value = CType(Time.Value,Long)
            Else
                Me.Adapter.InsertCommand.Parameters(7).Value = Global.System.DBNull.Value
            End If
            If (WaveForm.HasValue = true) Then
                Me.Adapter.InsertCommand.Parameters(8).Value = CType(WaveForm.Value,Integer)
            Else
                Me.Adapter.InsertCommand.Parameters(8).Value = Global.System.DBNull.Value
            End If
            If (MeasureValuePercent.HasValue = true) Then
                Me.Adapter.InsertCommand.Parameters(9).Value = CType(MeasureValuePercent.Value,Double)
            Else
                Me.Adapter.InsertCommand.Parameters(9).Value = Global.System.DBNull.Value
            End If
            Me.Adapter.InsertCommand.Parameters(10).Value = CType(fSimpleItemSet_Id,Integer)
            Dim previousConnectionState As Global.System.Data.ConnectionState = Me.Adapter.InsertCommand.Connection.State
            If ((Me.Adapter.InsertCommand.Connection.State And Global.System.Data.ConnectionState.Open)  _
                        <> Global.System.Data.ConnectionState.Open) Then
                Me.Adapter.InsertCommand.Connection.Open
            End If
            Try 
                Dim returnValue As Integer = Me.Adapter.InsertCommand.ExecuteNonQuery
                Return returnValue
            Finally
                If (previousConnectionState = Global.System.Data.ConnectionState.Closed) Then
                    Me.Adapter.InsertCommand.Connection.Close
                End If
            End Try
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0"),  _
         Global.System.ComponentModel.Design.HelpKeywordAttribute("vs.data.TableAdapter"),  _
         Global.System.ComponentModel.DataObjectMethodAttribute(Global.System.ComponentModel.DataObjectMethodType.Update, true)>  _
        Public Overloads Overridable Function Update(ByVal IsVisible As Global.System.Nullable(Of Boolean), ByVal IsSelected As Global.System.Nullable(Of Boolean), ByVal IsRunning As Global.System.Nullable(Of Boolean), ByVal Frequency As Global.System.Nullable(Of Double), ByVal WobblePercent As Global.System.Nullable(Of Double), ByVal EnvelopeActive As Global.System.Nullable(Of Boolean), ByVal PowerPercent As Global.System.Nullable(Of Double), ByVal Time As Global.System.Nullable(Of Long), ByVal WaveForm As Global.System.Nullable(Of Integer), ByVal MeasureValuePercent As Global.System.Nullable(Of Double), ByVal fSimpleItemSet_Id As Integer, ByVal Original_Id As Integer) As Integer
            If (IsVisible.HasValue = true) Then
                Me.Adapter.UpdateCommand.Parameters(0).Value = CType(IsVisible.Value,Boolean)
            Else
                Me.Adapter.UpdateCommand.Parameters(0).Value = Global.System.DBNull.Value
            End If
            If (IsSelected.HasValue = true) Then
                Me.Adapter.UpdateCommand.Parameters(1).Value = CType(IsSelected.Value,Boolean)
            Else
                Me.Adapter.UpdateCommand.Parameters(1).Value = Global.System.DBNull.Value
            End If
            If (IsRunning.HasValue = true) Then
                Me.Adapter.UpdateCommand.Parameters(2).Value = CType(IsRunning.Value,Boolean)
            Else
                Me.Adapter.UpdateCommand.Parameters(2).Value = Global.System.DBNull.Value
            End If
            If (Frequency.HasValue = true) Then
                Me.Adapter.UpdateCommand.Parameters(3).Value = CType(Frequency.Value,Double)
            Else
                Me.Adapter.UpdateCommand.Parameters(3).Value = Global.System.DBNull.Value
            End If
            If (WobblePercent.HasValue = true) Then
                Me.Adapter.UpdateCommand.Parameters(4).Value = CType(WobblePercent.Value,Double)
            Else
                Me.Adapter.UpdateCommand.Parameters(4).Value = Global.System.DBNull.Value
            End If
            If (EnvelopeActive.HasValue = true) Then
                Me.Adapter.UpdateCommand.Parameters(5).Value = CType(EnvelopeActive.Value,Boolean)
            Else
                Me.Adapter.UpdateCommand.Parameters(5).Value = Global.System.DBNull.Value
            End If
            If (PowerPercent.HasValue = true) Then
                Me.Adapter.UpdateCommand.Parameters(6).Value = CType(PowerPercent.Value,Double)
            Else
                Me.Adapter.UpdateCommand.Parameters(6).Value = Global.System.DBNull.Value
            End If
            If (Time.HasValue = true) Then
                Me.Adapter.UpdateCommand.Parameters(7).Value = CType(Time.Value,Long)
            Else
                Me.Adapter.UpdateCommand.Parameters(7).Value = Global.System.DBNull.Value
            End If
            If (WaveForm.HasValue = true) Then
                Me.Adapter.UpdateCommand.Parameters(8).Value = CType(WaveForm.Value,Integer)
            Else
                Me.Adapter.UpdateCommand.Parameters(8).Value = Global.System.DBNull.Value
            End If
            If (MeasureValuePercent.HasValue = true) Then
                Me.Adapter.UpdateCommand.Parameters(9).Value = CType(MeasureValuePercent.Value,Double)
            Else
                Me.Adapter.UpdateCommand.Parameters(9).Value = Global.System.DBNull.Value
            End If
            Me.Adapter.UpdateCommand.Parameters(10).Value = CType(fSimpleItemSet_Id,Integer)
            Me.Adapter.UpdateCommand.Parameters(11).Value = CType(Original_Id,Integer)
            Dim previousConnectionState As Global.System.Data.ConnectionState = Me.Adapter.UpdateCommand.Connection.State
            If ((Me.Adapter.UpdateCommand.Connection.State And Global.System.Data.ConnectionState.Open)  _
                        <> Global.System.Data.ConnectionState.Open) Then
                Me.Adapter.UpdateCommand.Connection.Open
            End If
            Try 
                Dim returnValue As Integer = Me.Adapter.UpdateCommand.ExecuteNonQuery
                Return returnValue
            Finally
                If (previousConnectionState = Global.System.Data.ConnectionState.Closed) Then
                    Me.Adapter.UpdateCommand.Connection.Close
                End If
            End Try
        End Function
    End Class
    
End Namespace
