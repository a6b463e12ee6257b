' Defines a contract requiring implementers to provide one Boolean-returning Render method.
Option Strict Off
Option Explicit On

Imports BMS
Imports System.Data.OleDb
Imports System.Data.SqlClient

Public Interface Determination
    Function Render() As Boolean
End Interface
