Namespace Databases

    ''' <summary>
    ''' A database that a schema is written for, with the limits that its names and strings keep to.
    ''' </summary>
    <ComponentModel.TypeConverter(GetType(ListConverter))> _
    Public MustInherit Class AbstractDatabase
        ''' <summary>
        ''' Only the constructor sets these four, so a database's limits never change after it is
        ''' made.
        ''' </summary>
        Private m_name As String
        Private m_maxIdentifierLength As Integer
        Private m_maxVarCharSize As Integer
        Private m_isGuidSupported As Boolean

        ''' <summary>
        ''' The databases that the user picks from.
        ''' </summary>
        Friend Shared ReadOnly All As AbstractDatabase() = {New DB2, New Firebird, New SQLServer2005, New SQLServer2000, New SQLServer7, New MySQL, New Oracle, New Oracle9i, New PostgreSQL, New PostgreSQL81, New SQLite, New Sybase}

        ''' <summary>
        ''' Each subclass passes fixed limits, and DB2 comes first in All, so it is the DataBridge's
        ''' starting target.
        ''' </summary>
        Protected Sub New(ByVal name As String, ByVal maxIdentifierLength As Integer, ByVal maxVarCharSize As Integer, ByVal isGuidSupported As Boolean)
            m_name = name
            m_maxIdentifierLength = maxIdentifierLength
            m_maxVarCharSize = maxVarCharSize
            m_isGuidSupported = isGuidSupported
        End Sub

        Public ReadOnly Property Name() As String
            Get
                Return m_name
            End Get
        End Property

        ''' <summary>
        ''' The longest string that a variable-length text column holds.
        ''' </summary>
        Public ReadOnly Property MaxVarCharSize() As Integer
            Get
                ' For example, 4000 for the SQL Server and Oracle entries and 10485760 for both
                ' PostgreSQL entries.
                Return m_maxVarCharSize
            End Get
        End Property

        Public ReadOnly Property IsGuidSupported() As Boolean
            Get
                ' False for DB2, MySQL, both PostgreSQL entries and Sybase.
                Return m_isGuidSupported
            End Get
        End Property

        ''' <summary>
        ''' The name cut to the longest identifier that the database takes.
        ''' </summary>
        Public Function trimTableName(ByVal tableName As String) As String
            Return cut(tableName)
        End Function

        ''' <summary>
        ''' Column names get the same limit as table names, through the same cut.
        ''' </summary>
        Public Function trimColumnName(ByVal columnName As String) As String
            Return cut(columnName)
        End Function

        ''' <summary>
        ''' Keeps the first m_maxIdentifierLength characters: with Oracle's 30, a 35-character name
        ''' loses its last 5, while a name of 30 or fewer comes back as it is. The identifier must
        ''' not be Nothing, since its Length is read.
        ''' </summary>
        Private Function cut(ByVal identifier As String) As String
            If identifier.Length <= m_maxIdentifierLength Then Return identifier
            Return identifier.Substring(0, m_maxIdentifierLength)
        End Function

        Public Overrides Function ToString() As String
            ' ListConverter matches the user's text against this, so each database in All needs a
            ' distinct name.
            Return m_name
        End Function

    End Class

    Public Class DB2
        Inherits AbstractDatabase

        Public Sub New()
            ' DB2 keeps names of up to 128 characters and has no Guid support.
            MyBase.New("DB2", 128, 32672, False)
        End Sub

    End Class

    Public Class Firebird
        Inherits AbstractDatabase

        Public Sub New()
            ' Firebird allows 31-character identifiers, shorter than most entries here.
            MyBase.New("Firebird", 31, 32765, True)
        End Sub

    End Class

    Public Class SQLServer2005
        Inherits AbstractDatabase

        Public Sub New()
            ' The three SQL Server entries carry the same limits, and only their names differ.
            MyBase.New("SQL Server 2005", 128, 4000, True)
        End Sub

    End Class

    Public Class SQLServer2000
        Inherits AbstractDatabase

        Public Sub New()
            MyBase.New("SQL Server 2000", 128, 4000, True)
        End Sub

    End Class

    Public Class SQLServer7
        Inherits AbstractDatabase

        Public Sub New()
            MyBase.New("SQL Server 7", 128, 4000, True)
        End Sub

    End Class

    Public Class MySQL
        Inherits AbstractDatabase

        Public Sub New()
            ' MySQL names longer than 64 characters are cut to 64.
            MyBase.New("MySQL", 64, 65535, False)
        End Sub

    End Class

    Public Class Oracle
        Inherits AbstractDatabase

        Public Sub New()
            ' Oracle and Oracle 9i likewise differ only by name.
            MyBase.New("Oracle", 30, 4000, True)
        End Sub

    End Class

    Public Class Oracle9i
        Inherits AbstractDatabase

        Public Sub New()
            MyBase.New("Oracle 9i", 30, 4000, True)
        End Sub

    End Class

    Public Class PostgreSQL
        Inherits AbstractDatabase

        Public Sub New()
            ' PostgreSQL and PostgreSQL81 carry identical limits, and only the name differs.
            MyBase.New("PostgreSQL", 63, 10485760, False)
        End Sub

    End Class

    Public Class PostgreSQL81
        Inherits AbstractDatabase

        Public Sub New()
            MyBase.New("PostgreSQL 8.1", 63, 10485760, False)
        End Sub

    End Class

    Public Class SQLite
        Inherits AbstractDatabase

        Public Sub New()
            ' Integer.MaxValue as the identifier limit means cut never shortens a name for SQLite.
            MyBase.New("SQLite", Integer.MaxValue, 1000000000, True)
        End Sub

    End Class

    Public Class Sybase
        Inherits AbstractDatabase

        Public Sub New()
            ' A Sybase name of up to 255 characters passes cut unchanged.
            MyBase.New("Sybase", 255, 16384, False)
        End Sub

    End Class

End Namespace
