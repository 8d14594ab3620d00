Partial Public Class PGSQLLogin
	Inherits Form
End Class
