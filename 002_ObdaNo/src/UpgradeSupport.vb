''' <summary>
''' Holds one DAO database engine, created once and shared project-wide.
''' </summary>
Friend Module UpgradeSupport
	Friend DAODBEngine_definst As DAO.DBEngine = New DAO.DBEngine
End Module
