Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Data.Linq
Imports System.Data.Linq.Mapping
Imports System.Linq.Expressions
Imports System.Reflection


Namespace Warehouse_Inventory
<Global.System.Data.Linq.Mapping.TableAttribute(Name:="AntennaConfigurations")>  _
Public Class AntennaConfig
	
	<Global.System.Data.Linq.Mapping.ColumnAttribute(IsPrimaryKey:=true)>  _
	Public ReaderId As String
	
	<Global.System.Data.Linq.Mapping.ColumnAttribute(IsPrimaryKey:=true)>  _
	Public AntennaNumber As Integer
	
	<Global.System.Data.Linq.Mapping.ColumnAttribute()>  _
	Public TxPower_dBm As Double
	
	<Global.System.Data.Linq.Mapping.ColumnAttribute()>  _
	Public RxSens_dBm As Integer
	
	<Global.System.Data.Linq.Mapping.ColumnAttribute()>  _
	Public LocationName As String
	
	<Global.System.Data.Linq.Mapping.ColumnAttribute()>  _
	Public Enabled As Boolean
	
	Public Sub New()
		MyBase.New
	End Sub
	Public Sub New(ByVal ReaderId As String, ByVal AntennaNumber As Integer, ByVal TxPower As Double, ByVal RxSens As Integer, ByVal LocationName As String, ByVal Enabled As Boolean)
		MyBase.New
		Me.ReaderId = ReaderId
		Me.AntennaNumber = AntennaNumber
		Me.TxPower_dBm = TxPower
		Me.RxSens_dBm = RxSens
		Me.LocationName = LocationName
		Me.Enabled = Enabled
	End Sub
	
	Public ReadOnly Property LocationId As String
		Get
			' The separator gives each reader/antenna pair its own id, in TagActivity.LocationId's form.
			Return Me.ReaderId & "/" & Me.AntennaNumber.ToString()
		End Get
	End Property
	
	
	Public Overrides Function ToString() As String
		Return String.Format("Reader ID: {0}, Ant. {1}, Pwr {2}, Sens {3}, Loc {4}, Enabled {5}", Me.ReaderId, Me.AntennaNumber, Me.TxPower_dBm.ToString(), Me.RxSens_dBm.ToString(), Me.LocationName, Me.Enabled)
	End Function
	
End Class

Public Class RFIDWarehouseDB
    Inherits System.Data.Linq.DataContext
	
	Public Readers As System.Data.Linq.Table(Of ReaderInfo)
	
	Public ReaderConfiguration As System.Data.Linq.Table(Of AntennaConfig)
	
	Public CurrentTagLocation As System.Data.Linq.Table(Of RenleTro.GalaxyTrack.GE.CurrentTagLocation)
	
	Public Sub New(ByVal Connection As String)
		MyBase.New(Connection)
	End Sub
	
	<Global.System.Data.Linq.Mapping.FunctionAttribute(Name:="dbo.PurgeTagObservationLog")>  _
	Public Function PurgeTagObservationLog(<Global.System.Data.Linq.Mapping.ParameterAttribute(DbType:="smallint", Name:="batch")> ByVal batchCount As String, <Global.System.Data.Linq.Mapping.ParameterAttribute(DbType:="datetime", Name:="purgeDate")> ByVal PurgeDate As Date) As <Global.System.Data.Linq.Mapping.ParameterAttribute(DbType:="Int")> Integer
		Dim result As IExecuteResult
		result = Me.ExecuteMethodCall(Me, CType(MethodInfo.GetCurrentMethod,MethodInfo), batchCount, PurgeDate)
		Return CType(result.ReturnValue,Integer)
	End Function
	
End Class
End Namespace
