' Declares the class's instance state: SQL Server data-access objects, helper and audit instances,
' and a Spanish (Paraguay) culture with date fields.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports BD
Imports System.Math
Partial Public Class Cobranzas

#Region "Instancias"
    Dim sentfuncion As New Funcion.Funcion
    Dim sentfuncion2 As New Funcion.Cadenas
    Dim sql As String
    Dim cmd As SqlCommand
    Dim ds As DataSet
    Dim dr As SqlDataReader
    Dim da As SqlDataAdapter
    Dim cnn As SqlConnection
    Dim myTrans As SqlTransaction
    Dim ser As New BD.ABD
    Dim auditoria As New SentAuditoria.Auditoria
    Dim strFecha As String
#End Region

    ''' <summary>
    ''' Passing True lets the user's own system settings for this culture override its defaults.
    ''' </summary>
    Dim formato As New System.Globalization.CultureInfo("es-PY", True)
    Dim fecha As DateTime
    Dim b As DateTime

End Class
