' Provides one DAO database engine instance for the whole project.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports System.Math
Imports System.Data.Odbc

Module UpgradeSupport
    ''' <summary>
    ''' Created once, when the module is first used.
    ''' </summary>
    Friend DAODBEngine_definst As DAO.DBEngine = New DAO.DBEngineClass()

End Module
