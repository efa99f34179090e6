''' <summary>
''' Holds one question's data as plain read-write properties: a question ID, five answer entry IDs,
''' four choice texts each paired with a correct flag, and three response fields for a yes/no value,
''' a short answer and a selected choice. Each property only stores and returns its backing field
''' with no checks, so unset numbers read 0, unset flags read False and unset strings read Nothing.
''' Any caller can set the properties in any order.
''' </summary>
Public Class AnswersData
    ''' <summary>
    ''' Each Private field backs the property of the same name without the underscore, and only that
    ''' property's Get and Set touch it.
    ''' </summary>
    Private _QuestionID As Integer
    Public Property QuestionID() As Integer
        Get
            Return _QuestionID
        End Get
        Set(ByVal value As Integer)
            _QuestionID = value
        End Set
    End Property
    ''' <summary>
    ''' AnswerEntryID is separate from the four numbered entry IDs below, and nothing in this class
    ''' links it to them.
    ''' </summary>
    Private _AnswerEntryID As Integer
    Public Property AnswerEntryID() As Integer
        Get
            Return _AnswerEntryID
        End Get
        Set(ByVal value As Integer)
            _AnswerEntryID = value
        End Set
    End Property
    ''' <summary>
    ''' The numbered entry IDs match Choice1 to Choice4 only by name, so callers must keep an ID and
    ''' its choice in step when they fill or read them.
    ''' </summary>
    Private _Answer1EntryID As Integer
    Public Property Answer1EntryID() As Integer
        Get
            Return _Answer1EntryID
        End Get
        Set(ByVal value As Integer)
            _Answer1EntryID = value
        End Set
    End Property
    Private _Answer2EntryID As Integer
    Public Property Answer2EntryID() As Integer
        Get
            Return _Answer2EntryID
        End Get
        Set(ByVal value As Integer)
            _Answer2EntryID = value
        End Set
    End Property
    Private _Answer3EntryID As Integer
    Public Property Answer3EntryID() As Integer
        Get
            Return _Answer3EntryID
        End Get
        Set(ByVal value As Integer)
            _Answer3EntryID = value
        End Set
    End Property
    Private _Answer4EntryID As Integer
    Public Property Answer4EntryID() As Integer
        Get
            Return _Answer4EntryID
        End Get
        Set(ByVal value As Integer)
            _Answer4EntryID = value
        End Set
    End Property


    ''' <summary>
    ''' Each choice's text and correct flag are set independently, so nothing here stops several
    ''' choices, or none, from being marked correct.
    ''' </summary>
    Private _Choice1Text As String
    Public Property Choice1Text() As String
        Get
            Return _Choice1Text
        End Get
        Set(ByVal value As String)
            _Choice1Text = value
        End Set
    End Property
    Private _Choice1Correct As Boolean
    Public Property Choice1Correct() As Boolean
        Get
            Return _Choice1Correct
        End Get
        Set(ByVal value As Boolean)
            _Choice1Correct = value
        End Set
    End Property
    Private _Choice2Text As String
    Public Property Choice2Text() As String
        Get
            Return _Choice2Text
        End Get
        Set(ByVal value As String)
            _Choice2Text = value
        End Set
    End Property
    Private _Choice2Correct As Boolean
    Public Property Choice2Correct() As Boolean
        Get
            Return _Choice2Correct
        End Get
        Set(ByVal value As Boolean)
            _Choice2Correct = value
        End Set
    End Property
    Private _Choice3Text As String
    Public Property Choice3Text() As String
        Get
            Return _Choice3Text
        End Get
        Set(ByVal value As String)
            _Choice3Text = value
        End Set
    End Property
    Private _Choice3Correct As Boolean
    Public Property Choice3Correct() As Boolean
        Get
            Return _Choice3Correct
        End Get
        Set(ByVal value As Boolean)
            _Choice3Correct = value
        End Set
    End Property
    Private _Choice4Text As String
    Public Property Choice4Text() As String
        Get
            Return _Choice4Text
        End Get
        Set(ByVal value As String)
            _Choice4Text = value
        End Set
    End Property
    Private _Choice4Correct As Boolean
    Public Property Choice4Correct() As Boolean
        Get
            Return _Choice4Correct
        End Get
        Set(ByVal value As Boolean)
            _Choice4Correct = value
        End Set
    End Property


    'ANSWERS SUBMITTED

    Private _YesNo As Integer
    ''' <summary>
    ''' YesNo is an Integer rather than a Boolean, so it holds whatever number is assigned and reads
    ''' 0 until set.
    ''' </summary>
    Public Property YesNo() As Integer
        Get
            Return _YesNo
        End Get
        Set(ByVal value As Integer)
            _YesNo = value
        End Set
    End Property

    ''' <summary>
    ''' ShortAnswer is Nothing until assigned, so code that reads it must allow for Nothing as well
    ''' as an empty string.
    ''' </summary>
    Private _ShortAnswer As String
    Public Property ShortAnswer() As String
        Get
            Return _ShortAnswer
        End Get
        Set(ByVal value As String)
            _ShortAnswer = value
        End Set
    End Property


    Private _MultipleChoiceSelectedAnswer As Integer
    ''' <summary>
    ''' The selected answer is stored as given, with no check against the four choices, and reads 0
    ''' until set.
    ''' </summary>
    Public Property MultipleChoiceSelectedAnswer() As Integer
        Get
            Return _MultipleChoiceSelectedAnswer
        End Get
        Set(ByVal value As Integer)
            _MultipleChoiceSelectedAnswer = value
        End Set
    End Property


End Class
