Imports System.Data
''' <summary>
''' Groups eleven named DataTables behind properties, and ToDataSet packs copies of ten of them into
''' one DataSet.
''' </summary>
Public Class clsDataSet

	''' <summary>
	''' The getter returns the stored table instance itself, so a caller's row or column changes
	''' alter the held table. The setter replaces the instance and keeps whatever TableName the new
	''' table has.
	''' </summary>
	Public Property ent_remote As DataTable
		Get
			Return _ent_remote
		End Get
		Set(value As DataTable)
			_ent_remote = value
		End Set
	End Property

	Public Property cat_remote As DataTable
		Get
			Return _cat_remote
		End Get
		Set(value As DataTable)
			_cat_remote = value
		End Set
	End Property

	Public Property ent_local As DataTable
		Get
			Return _ent_local
		End Get
		Set(value As DataTable)
			_ent_local = value
		End Set
	End Property

	Public Property cat_local As DataTable
		Get
			Return _cat_local
		End Get
		Set(value As DataTable)
			_cat_local = value
		End Set
	End Property

	Public Property cat_updates As DataTable
		Get
			Return _cat_updates
		End Get
		Set(value As DataTable)
			_cat_updates = value
		End Set
	End Property

	Public Property data_updates As DataTable
		Get
			Return _data_updates
		End Get
		Set(value As DataTable)
			_data_updates = value
		End Set
	End Property

	Public Property data_local As DataTable
		Get
			Return _data_local
		End Get
		Set(value As DataTable)
			_data_local = value
		End Set
	End Property

	Public Property data_remote As DataTable
		Get
			Return _data_remote
		End Get
		Set(value As DataTable)
			_data_remote = value
		End Set
	End Property

	Public Property cat_test As DataTable
		Get
			Return _cat_test
		End Get
		Set(value As DataTable)
			_cat_test = value
		End Set
	End Property

	Public Property main_dt As DataTable
		Get
			Return _main_dt
		End Get
		Set(value As DataTable)
			_main_dt = value
		End Set
	End Property

	Public Property status As DataTable
		Get
			Return _status
		End Get
		Set(value As DataTable)
			_status = value
		End Set
	End Property

	''' <summary>
	''' Each table starts empty with a TableName matching its property. This keeps the names in
	''' ToDataSet unique unless a setter brings in a table with a clashing name.
	''' </summary>
	Private _ent_remote As DataTable = New DataTable("ent_remote")
	Private _cat_remote As DataTable = New DataTable("cat_remote")
	Private _ent_local As DataTable = New DataTable("ent_local")
	Private _cat_local As DataTable = New DataTable("cat_local")
	Private _cat_updates As DataTable = New DataTable("cat_updates")
	Private _data_updates As DataTable = New DataTable("data_updates")
	Private _data_local As DataTable = New DataTable("data_local")
	Private _data_remote As DataTable = New DataTable("data_remote")
	Private _cat_test As DataTable = New DataTable("cat_test")
	Private _main_dt As DataTable = New DataTable("main_dt")
	Private _status As DataTable = New DataTable("status")

	''' <summary>
	''' The returned DataSet is detached from this object: later edits to either side do not reach
	''' the other.
	''' </summary>
	Public Function ToDataSet() As DataSet
		Dim ds As DataSet = New DataSet
		' This array lists ten of the eleven tables. cat_test is not included, and the DataSet's
		' table order follows this list.
		Dim tbls As DataTable() = {_ent_remote, _cat_remote, _ent_local, _cat_local, _cat_updates, _data_local, _data_remote, _data_updates, _status, _main_dt}

		For Each dt As DataTable In tbls
			' Copy duplicates schema and rows. Adding copies leaves the originals free of DataSet
			' membership, since a DataTable can belong to only one DataSet. A table set to Nothing
			' through its property would make this call throw.
			ds.Tables.Add(dt.Copy)
		Next
		Return ds
	End Function

End Class
