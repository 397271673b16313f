Option Strict Off
Option Explicit On

Imports DAO
''' <summary>
''' Holds one DBEngine instance, created when the module is first used.
''' </summary>
Module UpgradeSupport

    '''Provides early/late binding for the class.
    Friend DAODBEngine_definst As New DBEngine


End Module
