' Groups the values supplied when a new item is created from mobile: a process number, area and
' location numbers, a name, a priority, a status text and three free string parameters. Each
' property is a plain field wrapper with no checks, so unset numbers are 0 and unset strings
' Nothing. The class has no Serializable attribute, so runtime serializers that require it will
' not accept instances.
Namespace ViewModels
    Public Class MobileNewItemInfo

        Private _ProcId As Integer
        Public Property ProcId() As Integer
            Get
                Return _ProcId
            End Get
            Set(value As Integer)
                _ProcId = value
            End Set
        End Property

        Private _AreaId As Integer
        Public Property AreaId() As Integer
            Get
                Return _AreaId
            End Get
            Set(value As Integer)
                _AreaId = value
            End Set
        End Property

        Private _LocationId As Integer
        Public Property LocationId() As Integer
            Get
                Return _LocationId
            End Get
            Set(value As Integer)
                _LocationId = value
            End Set
        End Property

        Private _Name As String
        Public Property Name() As String
            Get
                Return _Name
            End Get
            Set(value As String)
                _Name = value
            End Set
        End Property

        ''' <summary>
        ''' Priority is a bare Integer with no range check, and any value, including 0 or a
        ''' negative, is stored as given.
        ''' </summary>
        Private _Priority As Integer
        Public Property Priority() As Integer
            Get
                Return _Priority
            End Get
            Set(value As Integer)
                _Priority = value
            End Set
        End Property

        Private _Status As String
        Public Property Status() As String
            Get
                Return _Status
            End Get
            Set(value As String)
                _Status = value
            End Set
        End Property

        ''' <summary>
        ''' Param1 to Param3 are untyped text slots that nothing here gives meaning to. Their
        ''' content depends entirely on the code that fills and reads them.
        ''' </summary>
        Private _Param1 As String
        Public Property Param1() As String
            Get
                Return _Param1
            End Get
            Set(value As String)
                _Param1 = value
            End Set
        End Property

        Private _Param2 As String
        Public Property Param2() As String
            Get
                Return _Param2
            End Get
            Set(value As String)
                _Param2 = value
            End Set
        End Property

        Private _Param3 As String
        Public Property Param3() As String
            Get
                Return _Param3
            End Get
            Set(value As String)
                _Param3 = value
            End Set
        End Property

    End Class
End Namespace
