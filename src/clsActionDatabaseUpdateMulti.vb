Imports Newtonsoft.Json
Imports LiteDB

''' <summary>
''' Settings for one step that writes CSV or Json rows into a table. The SQL it needs is built
''' once by CreateSQLStatements and kept in private fields, and every property exposing it is
''' excluded from Json and Bson.
''' </summary>
Public Class clsActionDatabaseUpdateMulti

	Public Property _id As String                                                               'Friendly Name
	Public Property ClassName As String = "DatabaseUpdateMulti"                                 'We store the class name because in the DB we may be storing various types of actions and we need to know which we should be de-serializing
	Public Property ClassDesc As String = "Update A Database Using CSV Or Json"                 'Store a description of the action
	<JsonIgnore> <BsonIgnore>
	Public Property ClassGroup As String = "Data"                                               'This is the group that the action appears in the designer (Not serialized)
	Public Property Connection As clsActionDatabaseConnection                                   'Holds all the connection details for a database connection (Db Type, Server Name, Server Port, Username,  Password, Database Name)
	Public Property TableName As String = ""                                                    'Table Or Collection Name
	Public Property CSVOrJsonText As String = ""                                                'This is the csv or json text
	Public Property IsJson As Boolean                                                           'If true, then the datasource is json, if False, then it's CSV
	Public Property JsonStartAtPath As String = ""                                              'If we're dealing with Json, we need to know if we should start at a new path
	Public Property CSVHasHeaders As Boolean = True                                             'If the CSV has headers, then we know how to map columns
	Public Property ColumnMappings As String = ""                                               'A table representing how we create the mapping between the columns in the incoming data and the table columns 
	Public Property AssignInsertRowsTo As String = ""                                           'How Many rows were inserted Into the database?
	Public Property AssignUpdateRowsTo As String = ""                                           'How Many rows were updated Into the database?


	<JsonIgnore> <BsonIgnore>
	Public ReadOnly Property ActionDescription As String
		Get
			' IIf returns Object, so ToString is needed before the result can be passed on as
			' text. The updated count is described before the inserted count.
			Return Connection.ActionDescription & MarkUpUnQuoted("Table", "", False) & MarkUp(TableName, Theme.SyntaxColor.Param1, False) & MarkUpUnQuoted("Update Using", "", False) & MarkUpUnQuoted(IIf(IsJson, "Json", "CSV").ToString, Theme.SyntaxColor.Param2, False) & MarkUpUnQuoted("From", "", False) & MarkUp(CSVOrJsonText, Theme.SyntaxColor.Param3, False) & MarkUpAssignTo(AssignUpdateRowsTo, "Assign Updated Row Count To") & MarkUpAssignTo(AssignInsertRowsTo, "Inserted Row Count")
		End Get
	End Property

	Private strSQLInsert As String = ""
	Private strSQLUpdate As String = ""
	Private strSQLSelect As String = ""
	Private strSQLSelectFieldsTableData As String = ""


	Private colParameterMapping As Dictionary(Of String, String)
	Private intMappingsCreatedCount As Integer

	<JsonIgnore> <BsonIgnore>
	Public ReadOnly Property SelectColumnMappings As String
		Get
			Return strSQLSelectFieldsTableData
		End Get
	End Property

	<JsonIgnore> <BsonIgnore>
	Default ReadOnly Property SourceColumnNameFromDBColumn(DatabaseColumn As String) As String
		Get
			Try
				' Returns "" both before any mapping is built and for an unknown column. Keys
				' are DatabaseParameterName values, not raw column names.
				If colParameterMapping IsNot Nothing AndAlso colParameterMapping.ContainsKey(DatabaseColumn) Then Return colParameterMapping(DatabaseColumn)
				Return ""
			Catch
				Return ""
			End Try
		End Get
	End Property

	''' <summary>
	''' Only the first call that builds at least one field does any work. After that the cached
	''' count is returned, even if TableName or TableData differ. A table with no rows leaves
	''' the count at 0, so it is rebuilt on every call. The TableName parameter hides the
	''' property of the same name.
	''' </summary>
	ReadOnly Property CreateSQLStatements(TableName As String, TableData As String) As Integer
		Get
			Try
				If intMappingsCreatedCount = 0 Then
					Dim tdColumns As New clsTableData("", "")
					Dim tdColumnsPrimaryKey As New clsTableData("", "")
					Dim intPrimaryKeyCount As Integer
					' Columns by index: 0 name, 1 type, 2 size, 3 key flag, 4 value. The value
					' column becomes each field's default.
					tdColumns.FormatString = "Column Name|Type|Size,Integer|Key,Boolean|Value"
					tdColumns.TableString = TableData
					tdColumnsPrimaryKey.FormatString = tdColumns.FormatString

					Dim actSqlTable As New clsActionsSQLTable(Connection.DBType)
					actSqlTable.Table = TableName
					If colParameterMapping Is Nothing Then
						colParameterMapping = New Dictionary(Of String, String)
					End If
					For intRow As Integer = 0 To tdColumns.RowCount - 1
						Dim actField As New clsActionExtractField
						actField.Name = tdColumns.RowColString(intRow, 0)
						actField.DefaultValue = tdColumns.RowColString(intRow, 4)
						actField.InsertFieldName = actField.Name
						actField.InsertInto = TableName
						If tdColumns.RowColString(intRow, 3).BoolFromString Then
							actField.KeyExists = True
							tdColumnsPrimaryKey.RowColString(intPrimaryKeyCount, 0) = tdColumns.RowColString(intRow, 0)
							tdColumnsPrimaryKey.RowColString(intPrimaryKeyCount, 1) = tdColumns.RowColString(intRow, 1)
							tdColumnsPrimaryKey.RowColString(intPrimaryKeyCount, 2) = tdColumns.RowColString(intRow, 2)
							tdColumnsPrimaryKey.RowColString(intPrimaryKeyCount, 3) = tdColumns.RowColString(intRow, 3)
							tdColumnsPrimaryKey.RowColString(intPrimaryKeyCount, 4) = tdColumns.RowColString(intRow, 4)
							intPrimaryKeyCount += 1
						End If

						' If a later row has the same parameter name, its default replaces the
						' earlier one instead of throwing. The dictionary also keeps entries
						' from earlier builds.
						If colParameterMapping.ContainsKey(actField.DatabaseParameterName) Then
							colParameterMapping(actField.DatabaseParameterName) = actField.DefaultValue
						Else
							colParameterMapping.Add(actField.DatabaseParameterName, actField.DefaultValue)
						End If
						actSqlTable.Fields.Add(actField)
					Next
					'Now to generate our SQL
					strSQLInsert = actSqlTable.InsertStatement(False)
					strSQLUpdate = actSqlTable.UpdateStatement(False)
					strSQLSelect = actSqlTable.SelectStatement(False)
					strSQLSelectFieldsTableData = tdColumnsPrimaryKey.TableString
					' A non-zero field count marks the SQL as built, so later calls skip the
					' rebuild.
					intMappingsCreatedCount = actSqlTable.Fields.Count
					Return intMappingsCreatedCount
				Else
					Return intMappingsCreatedCount
				End If
			Catch
				' On any failure all generated text is cleared and the count reset, so callers
				' never see a partly built set.
				strSQLSelect = ""
				strSQLInsert = ""
				strSQLUpdate = ""
				strSQLSelectFieldsTableData = ""
				intMappingsCreatedCount = 0
				Return 0
			End Try

		End Get
	End Property

	<JsonIgnore> <BsonIgnore>
	Public ReadOnly Property SQLInsertStatement As String
		Get
			Return strSQLInsert
		End Get
	End Property

	<JsonIgnore> <BsonIgnore>
	Public ReadOnly Property SQLUpdateStatement As String
		Get
			Return strSQLUpdate
		End Get
	End Property

	<JsonIgnore> <BsonIgnore>
	Public ReadOnly Property SQLSelectStatement As String
		Get
			Return strSQLSelect
		End Get
	End Property


	Sub New()
		_id = UniqueKey
		' Created here so ActionDescription can read Connection on a new instance.
		Connection = New clsActionDatabaseConnection
	End Sub

	Overrides Function ToString() As String
		Return Newtonsoft.Json.JsonConvert.SerializeObject(Me, JsonSettings)
	End Function
End Class
