''' <summary>
''' Holds the details of one file download as plain, mutable values: its position in a batch, its
''' source and local destination, two identifiers it is filed under, when it was added and
''' completed, and its size. There is no validation or behaviour beyond the property accessors.
''' </summary>
Public Class DownloadFileInfo
    ''' <summary>
    ''' Any Integer is accepted, including zero or negative values, and nothing checks that it stays
    ''' within TotalFiles.
    ''' </summary>
    Public Property FileNumber As Integer
        Get
            Return _FileNumber
        End Get
        Set(value As Integer)
            _FileNumber = value
        End Set
    End Property

    Private _FileNumber As Integer

    Public Property TotalFiles As Integer
        Get
            Return _TotalFiles
        End Get
        Set(value As Integer)
            _TotalFiles = value
        End Set
    End Property

    Private _TotalFiles As Integer

    Public Property URL As String
        Get
            Return _URL
        End Get
        Set(value As String)
            _URL = value
        End Set
    End Property

    Private _URL As String

    Public Property LocalFile As String
        Get
            Return _LocalFile
        End Get
        Set(value As String)
            _LocalFile = value
        End Set
    End Property

    Private _LocalFile As String

    Public Property EntId As String
        Get
            Return _EntId
        End Get
        Set(value As String)
            _EntId = value
        End Set
    End Property

    Private _EntId As String

    Public Property CatId As String
        Get
            Return _CatId
        End Get
        Set(value As String)
            _CatId = value
        End Set
    End Property

    Private _CatId As String

    ''' <summary>
    ''' Until assigned, this and CompletedOn hold DateTime.MinValue because DateTime is a value
    ''' type. Nothing requires CompletedOn to be later than AddedOn.
    ''' </summary>
    Public Property AddedOn As DateTime
        Get
            Return _AddedOn
        End Get
        Set(value As DateTime)
            _AddedOn = value
        End Set
    End Property

    Private _AddedOn As DateTime

    Public Property CompletedOn As DateTime
        Get
            Return _CompletedOn
        End Get
        Set(value As DateTime)
            _CompletedOn = value
        End Set
    End Property

    Private _CompletedOn As DateTime

    ''' <summary>
    ''' A Long allows sizes beyond Integer's roughly 2 GB limit. The value is 0 until set.
    ''' </summary>
    Public Property FileSize As Long
        Get
            Return _FileSize
        End Get
        Set(value As Long)
            _FileSize = value
        End Set
    End Property

    ''' <summary>
    ''' Dim inside a class declares a Private field, the same as the other backing fields.
    ''' </summary>
    Dim _FileSize As Long

#Region "Public Methods"
    ''' <summary>
    ''' Leaves every field at its default: strings Nothing, numbers 0, dates MinValue.
    ''' </summary>
    Public Sub New()

    End Sub
#End Region
End Class
