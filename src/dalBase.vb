''' <summary>
''' The base of the DAL classes: through DALConn it gives them defaultDB, StringCnn and the
''' conversion helpers unqualified.
''' </summary>
Public Class dalBase
    Inherits DALConn
End Class
