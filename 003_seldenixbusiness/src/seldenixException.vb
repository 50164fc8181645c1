''' <summary>
''' Carries an error's type, number, source and description, plus the row and column where it arose,
''' all set by the constructor and readable or replaceable afterwards through untyped properties.
''' </summary>
Public Class SeldenixException : Inherits Exception
    Private m_ErrType As String
    Private m_ErrNumber As Integer
    Private m_ErrSource As String
    Private m_ErrDescription As String
    Private m_Row As Integer 'номер рядку, де виникла помилка
    Private m_Col As Integer 'номер колонки, де виникла помилка

    ''' <summary>
    ''' Each argument goes through its property setter, not straight to the field. The base
    ''' Exception is built without a message, so Message keeps the framework default. Row and column
    ''' are 0 when the caller gives no position.
    ''' </summary>
    Public Sub New(ByVal ErrType As String, ByVal ErrNumber As Integer, ByVal ErrSource As String, ByVal ErrDescription As String, Optional ByVal ErrRow As Integer = 0, Optional ByVal ErrCol As Integer = 0)
        Me.ErrType = ErrType
        Me.ErrNumber = ErrNumber
        Me.ErrSource = ErrSource
        Me.ErrDescription = ErrDescription
        Me.ErrRow = ErrRow
        Me.ErrCol = ErrCol
    End Sub
    ''' <summary>
    ''' With no As clause the property is typed Object, and each setter converts the value to its
    ''' field's type on assignment; for example, setting ErrNumber to "12" stores the integer 12.
    ''' </summary>
    Public Property ErrType()
        Get
            Return m_ErrType
        End Get
        Set(ByVal Value)
            m_ErrType = Value
        End Set
    End Property

    Public Property ErrNumber()
        Get
            Return m_ErrNumber
        End Get
        Set(ByVal Value)
            m_ErrNumber = Value
        End Set
    End Property

    Public Property ErrSource()
        Get
            Return m_ErrSource
        End Get
        Set(ByVal Value)
            m_ErrSource = Value
        End Set
    End Property
    Public Property ErrDescription()
        Get
            Return m_ErrDescription
        End Get
        Set(ByVal Value)
            m_ErrDescription = Value
        End Set
    End Property

    Public Property ErrRow()
        Get
            ' Assigning to the property name sets the getter's return value, just as Return m_Row
            ' would.
            ErrRow = m_Row
        End Get
        Set(ByVal Value)
            m_Row = Value
        End Set
    End Property

    Public Property ErrCol()
        Get
            ErrCol = m_Col
        End Get
        Set(ByVal Value)
            m_Col = Value
        End Set
    End Property
End Class
