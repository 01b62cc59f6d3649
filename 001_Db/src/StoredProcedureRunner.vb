' Runs the stored procedure named by the key on the session's connection and writes output values
' back into the list it was given. After it returns True, that list holds only the Output and
' InputOutput entries, each with ReturnValue set.
Option Explicit On
Option Infer Off

Imports System.Data.Common
Imports System.Collections.Generic
Imports MySql.Data.MySqlClient
Imports WelsaLio.Db

Friend NotInheritable Class StoredProcedureRunner
    Inherits DeferredValue(Of Boolean)
    Private ReadOnly _procedures As List(Of S_StoredProcedure)

    Public Sub New(ByVal driver As DatabaseDriver,
                   ByVal sql As String,
                   ByVal procedures As List(Of S_StoredProcedure))
        MyBase.New(driver, sql)
        _procedures = procedures
    End Sub

    Protected Overrides Function Create() As Boolean
        Using oCmd As DbCommand = GetSession().GetProvider().CreateCommand(
            GetKey(), GetSession().GetConnection(), Nothing)

            ' A CommandTimeout of 0 lets the call run with no time limit; no transaction is
            ' passed, so the command is not enlisted in one.
            oCmd.CommandTimeout = 0
            oCmd.CommandType = System.Data.CommandType.StoredProcedure

            Dim c As Int32, sp As S_StoredProcedure, dbp As DbParameter
            For c = 0 To _procedures.Count - 1
                sp = _procedures(c)
                dbp = GetSession().GetProvider().CreateParameter(sp)
                dbp.Direction = sp.Direction
                oCmd.Parameters.Add(dbp)
            Next c

            oCmd.ExecuteNonQuery()

            ' Walking backwards keeps index c valid for both collections, because RemoveAt shifts
            ' only entries already visited while Parameters keeps its original order.
            For c = _procedures.Count - 1 To 0 Step -1
                sp = _procedures(c)
                If ((sp.Direction = ParameterDirection.Output) OrElse (sp.Direction = ParameterDirection.InputOutput)) Then
                    sp.ReturnValue = oCmd.Parameters(c).Value
                    _procedures(c) = sp
                Else
                    _procedures.RemoveAt(c)
                End If
            Next c

            Return True
        End Using
    End Function
End Class
