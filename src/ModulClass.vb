' Holds the global state shared across forms, including the connection settings and strings that
' LoadRegisty fills, and assorted flags.
Imports System.IO.StreamWriter
Imports System.IO.StreamReader
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Module ModulClass
#Region "Global Connect ADODB"
    Public TSVName As String
    Public TDBName As String
    Public TUID As String
    Public TPW As String
    Public TIP As String
    Public Auten As String
    Public xConMicrosoftDataBase As String
    Public xConRegisty As String
#End Region

#Region "2545"
   
    Public CMD As String = ""
    Public Ck_HasKey As String
    Public Ck_HasP As String = ""
    ''' <summary>
    ''' Starts at 1. LoadRegisty overwrites it from TypeDatabase, and frmConfig's save button sets
    ''' it back to 1.
    ''' </summary>
    Public adoConn As Byte = 1
    Public cmdsqlStr As String
    Public cExecute As connExecute
    Public sqlStr As String
    Public ds_MENU As New DataSet
    ''' <summary>
    ''' Read once, when the module's fields are first initialized.
    ''' </summary>
    Public Com_name As String = Environment.MachineName
    Private TmpFormat As String
 
    Public CkDigi As String = "#.00"
    Public Lang As String
 
    Public cien As New System.Globalization.CultureInfo("en-US")

 
#End Region


End Module
