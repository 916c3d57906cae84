Namespace Tools
  ''' <summary>
  ''' Parameter Class containing User Parameter
  ''' </summary>
  ''' <remarks></remarks>
  Public Class UserParameters

#Region "Private Attributes"

    ''' <summary>
    ''' OldDocumentPath property
    ''' </summary>
    ''' <remarks></remarks>
    Private pisOldDocumentPath As String = ""


    ''' <summary>
    ''' OldTemplatePath property
    ''' </summary>
    ''' <remarks></remarks>
    Private pisOldTemplatePath As String = ""

    ''' <summary>
    ''' OldFolderPath property
    ''' </summary>
    ''' <remarks></remarks>
    Private pisOldFolderPath As String = ""

    ''' <summary>
    ''' DisplayToolTips property
    ''' </summary>
    ''' <remarks></remarks>
    Private pisDisplayToolTips As String = ""

    ''' <summary>
    ''' Booleans start False and NumberParagraph starts 0 until a value is set.
    ''' </summary>
    Private pibShowSpelling As Boolean
    'bShowSpelling 

    Private pibShowGrammatical As Boolean
    'bShowGrammatical 

    Private pibDisplayVerticalScrollBar As Boolean
    'bDisplayVerticalScrollBar, 

    Private pibDisplayScreenTips As Boolean
    ' bDisplayScreenTips

    Private piiNumberParagraph As Int32 = 0
    'iNumberParagraph, 

    Private pisDefaultSize As String = ""
    'sDefaultSize, 

    Private pisUserAddress As String = ""
    'sUserAddress 

    Private pisSqlSecurity As String = ""

#End Region

#Region "Public Property"

    ''' <summary>
    ''' Setter / Getter Property to Text Field 
    ''' </summary>
    ''' <value>Text Field Value</value>
    ''' <returns>Text Field Value</returns>
    ''' <remarks></remarks>
    Public Property OldDocumentPath() As String
      Get
        ' String fields start as "", but no setter checks its value, so any getter can return
        ' Nothing once Nothing has been set.
        Return pisOldDocumentPath
      End Get
      Set(ByVal value As String)
        pisOldDocumentPath = value
      End Set
    End Property

    ''' <summary>
    ''' Setter / Getter Property to Text Field 
    ''' </summary>
    ''' <value>Text Field Value</value>
    ''' <returns>Text Field Value</returns>
    ''' <remarks></remarks>
    Public Property OldTemplatePath() As String
      Get
        Return pisOldTemplatePath
      End Get
      Set(ByVal value As String)
        pisOldTemplatePath = value
      End Set
    End Property

    ''' <summary>
    ''' Setter / Getter Property to Text Field 
    ''' </summary>
    ''' <value>Text Field Value</value>
    ''' <returns>Text Field Value</returns>
    ''' <remarks></remarks>
    Public Property OldFolderPath() As String
      Get
        Return pisOldFolderPath
      End Get
      Set(ByVal value As String)
        pisOldFolderPath = value
      End Set
    End Property

    ''' <summary>
    ''' Setter / Getter Property to Text Field 
    ''' </summary>
    ''' <value>Text Field Value</value>
    ''' <returns>Text Field Value</returns>
    ''' <remarks></remarks>
    Public Property DisplayToolTips() As String
      Get
        ' Held as a string, unlike the Boolean DisplayScreenTips; callers must convert it
        ' themselves.
        Return pisDisplayToolTips
      End Get
      Set(ByVal value As String)
        pisDisplayToolTips = value
      End Set
    End Property

    ''' <summary>
    ''' Setter / Getter Property to Check Box Field
    ''' </summary>
    ''' <value>Check Box Field Value</value>
    ''' <returns>Check Box Field Value</returns>
    ''' <remarks></remarks>
    Public Property ShowSpelling() As Boolean
      Get
        Return pibShowSpelling
      End Get
      Set(ByVal value As Boolean)
        pibShowSpelling = value
      End Set
    End Property

    ''' <summary>
    ''' Setter / Getter Property to Check Box Field
    ''' </summary>
    ''' <value>Check Box Field Value</value>
    ''' <returns>Check Box Field Value</returns>
    ''' <remarks></remarks>
    Public Property ShowGrammatical() As Boolean
      Get
        Return pibShowGrammatical
      End Get
      Set(ByVal value As Boolean)
        pibShowGrammatical = value
      End Set
    End Property

    ''' <summary>
    ''' Setter / Getter Property to Check Box Field
    ''' </summary>
    ''' <value>Check Box Field Value</value>
    ''' <returns>Check Box Field Value</returns>
    ''' <remarks></remarks>
    Public Property DisplayVerticalScrollBar() As Boolean
      Get
        Return pibDisplayVerticalScrollBar
      End Get
      Set(ByVal value As Boolean)
        pibDisplayVerticalScrollBar = value
      End Set
    End Property

    ''' <summary>
    ''' Setter / Getter Property to Check Box Field
    ''' </summary>
    ''' <value>Check Box Field Value</value>
    ''' <returns>Check Box Field Value</returns>
    ''' <remarks></remarks>
    Public Property DisplayScreenTips() As Boolean
      Get
        Return pibDisplayScreenTips
      End Get
      Set(ByVal value As Boolean)
        pibDisplayScreenTips = value
      End Set
    End Property
    ''' <summary>
    ''' Setter / Getter Property to Numeric Field
    ''' </summary>
    ''' <value>Numeric Field Value</value>
    ''' <returns>Numeric Field Value</returns>
    ''' <remarks></remarks>
    Public Property NumberParagraph() As Int32
      Get
        ' No range check; zero and negative values are stored as given.
        Return piiNumberParagraph
      End Get
      Set(ByVal value As Int32)
        piiNumberParagraph = value
      End Set
    End Property

    ''' <summary>
    ''' Setter / Getter Property to Combo Box Field
    ''' </summary>
    ''' <value>Combo Box Value</value>
    ''' <returns>Combo Box Value SourceMember</returns>
    ''' <remarks></remarks>
    Public Property DefaultEnvelopeSize() As String
      Get
        ' Backed by pisDefaultSize; the property name and the field name differ, so search for
        ' both when changing it.
        Return pisDefaultSize
      End Get
      Set(ByVal value As String)
        pisDefaultSize = value
      End Set
    End Property

    ''' <summary>
    ''' Setter / Getter Property to Text Field 
    ''' </summary>
    ''' <value>Text Field Value</value>
    ''' <returns>Text Field Value</returns>
    ''' <remarks></remarks>
    Public Property UserAddress() As String
      Get
        Return pisUserAddress
      End Get
      Set(ByVal value As String)
        pisUserAddress = value
      End Set
    End Property

    ''' <summary>
    ''' Setter / Getter Property to Password Field 
    ''' </summary>
    ''' <value>Password</value>
    ''' <returns>Password</returns>
    ''' <remarks></remarks>
    Public Property SqlSecurity() As String
      Get
        ' Stored and returned exactly as given, with no transformation in either direction.
        Return pisSqlSecurity
      End Get
      Set(ByVal value As String)
        pisSqlSecurity = value
      End Set
    End Property

#End Region

  End Class
End Namespace
