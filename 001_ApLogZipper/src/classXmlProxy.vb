Option Strict On

'------------------------------------------------------------------
' classXmlProxy
'
' A class with read and write methods that allows
' storage and retrieval of settings. These settings
' are stored in memory in a collection of categories,
' each of which contains a collection of settings.
' Periodically the settings are saved to an external
' xml file, or read in from it.
'------------------------------------------------------------------
Public Class classXmlProxy

    '------------------------------------------------------------------
    ' Local data:

    ' Aggregates for storing settings (for quicker access @ runtime).
    Private m_sFileName As String
    Private m_Categories As CategoryCollection

    ' The root title for the XML file. This allows the XML file format to
    ' be independant of the name of the classXmlProxy component's host application. 
    Private m_sRootTitle As String = "Root"

    ' A comment for the root element of the XML file.
    Private m_sComment As String = ""

    ' True if the settings are saved to the external xml file
    ' after each ReadSetting or SetSetting.
    '
    ' Default = true.
    Private m_bForceSave As Boolean = True

    ' True if the xml file is read fresh before each ReadSetting
    ' or SetSetting, in case any settings have been hand edited
    ' (say while the application is not running.)
    '
    ' Default = true.
    Private m_bAlwaysReRead As Boolean = True

    '-------------------------------------------------------------------------------------------------------------------------
    ' PROPS:  Root, Comment, FileName, AlwaysSaveToDiskOnSetSetting, AlwaysReReadFirstOnReadOrSetSetting
    '-------------------------------------------------------------------------------------------------------------------------
    Public Property Root() As String
        Get
            Return m_sRootTitle
        End Get
        Set(ByVal Value As String)
            m_sRootTitle = Value
        End Set
    End Property
    Public Property Comment() As String
        Get
            Return m_sComment
        End Get
        Set(ByVal Value As String)
            m_sComment = Value
        End Set
    End Property

    Public Property FileName() As String
        Get
            Return m_sFileName
        End Get
        Set(ByVal Value As String)
            m_sFileName = Value
        End Set
    End Property

    Public Property AlwaysSaveToDiskOnSetSetting() As Boolean
        Get
            Return m_bForceSave
        End Get
        Set(ByVal Value As Boolean)
            m_bForceSave = Value
        End Set
    End Property

    ''' <summary>
    ''' When this is True but AlwaysSaveToDiskOnSetSetting is False, each access reloads the file,
    ''' and ClearAll discards any value set since the last Write.
    ''' </summary>
    Public Property AlwaysReReadFirstOnReadOrSetSetting() As Boolean
        Get
            Return m_bAlwaysReRead
        End Get
        Set(ByVal Value As Boolean)
            m_bAlwaysReRead = Value
        End Set
    End Property

    ' Constructor
    Public Sub New()
        m_Categories = New CategoryCollection()
    End Sub

    ' Constructor (associates the file and reads it)
    Public Sub New(ByVal sFileName As String)
        m_Categories = New CategoryCollection()
        ' If the file does not exist, the collection stays empty but the name is kept, so a later
        ' Write creates the file.
        Read(sFileName)
    End Sub

    '-------------------------------------------------------------------------------------------------------------------------
    ' Read associates a file with the class then reads the file into the class.
    ' PARAMS: Optional : string filename (if not passed in or = "" uses current assoc filename).
    ' RETURNS: Boolean (true=successful)
    '-------------------------------------------------------------------------------------------------------------------------
    Public Function Read(Optional ByVal sFileName As String = "") As Boolean
        If sFileName = "" Then
            sFileName = m_sFileName
        Else
            m_sFileName = sFileName
        End If
        ' Load runs only for an existing file. A missing file, or a Nothing name, leaves the
        ' in-memory settings untouched.
        Return IO.File.Exists(m_sFileName) AndAlso Load(m_sFileName)
    End Function

    '-------------------------------------------------------------------------------------------------------------------------
    ' Write associates a file with the class then writes the class to the file
    '-------------------------------------------------------------------------------------------------------------------------
    Public Function Write(Optional ByVal sFileName As String = "") As Boolean
        If sFileName = "" Then
            sFileName = m_sFileName
        Else
            m_sFileName = sFileName
        End If
        Return Save(sFileName)
    End Function

    '-------------------------------------------------------------------------------------------------------------------------
    ' ReadSetting first ascertains that settings have been read in from file, or
    ' from disk, according to the "don't force read" setting.
    ' It then fetches a Setting for the given VarName from the Category for
    ' the given category (creating either if necessary).  If the VarName setting 
    ' is created, it is saved to the Category with the default value 
    ' (or "" if default not passed).
    '
    ' PARAMS:
    '   sCategory: Category of setting: e.g. "Main Form"
    '   sVarName:  VarName of setting: e.g. "Left Edge"
    '   sDefault:  default to use if value does not exist: e.g. "100": default OR NO PARAM
    '
    ' RETURNS: The requested setting value: e.g. the value associated with "Main Form"
    '           "Left Edge".  If VarName setting is created, it is the default value
    '           (or "" if default not passed).
    '
    ' E.g. my_variable = ini.ReadSetting("Main Form", "Left Edge", "100")
    '
    '-------------------------------------------------------------------------------------------------------------------------
    Public Function ReadSetting(ByVal sCategory As String, ByVal sVarName As String, Optional ByVal sDefault As String = "") As String
        Try
            ' A reload replaces everything held in memory with the file's contents.
            If m_bAlwaysReRead Then Read()
            Dim cat As Category = m_Categories.Find(sCategory)
            ' A name that matches nothing gives a default Category whose name is Nothing, and that
            ' is how absence is detected here.
            If (cat.sCategoryName = Nothing) Then
                cat = New Category()
                cat.sCategoryName = sCategory
                ' A default Category has Settings Nothing, so the collection must be created
                ' before use.
                cat.Settings = New SettingsCollection()
                ' The returned value is a copy of the stored structure. Settings is a shared
                ' reference, so settings added through this copy still reach the stored category.
                cat = m_Categories.Add(cat)
            End If
            Dim Setting As Setting = cat.Settings(sVarName)
            If Setting.sVarName = Nothing Then
                Setting = New Setting()
                Setting.sVarName = sVarName
                ' A missing setting is stored with the default, so with force save on the default
                ' also lands in the file. E.g. ReadSetting("Main Form", "Left Edge", "100") on an
                ' empty file leaves Left Edge = 100 on disk.
                Setting.sValue = sDefault
                Setting = cat.Settings.Add(Setting)
            End If
            ' With force save on, every read rewrites the whole file.
            If m_bForceSave Then Write()
            Return Setting.sValue
        Catch ex As Exception
            MsgBox(ex.ToString)
            ' Any exception is shown to the user and the default is returned.
            Return sDefault
        End Try
    End Function

    ' e.g. ini.SetSetting("Main Form", "Left Edge", left.ToString);
    Public Function SetSetting(ByVal sCategory As String,
                               ByVal sVarName As String,
                               ByVal sValue As String) As Boolean
        Try
            If m_bAlwaysReRead Then Read()
            ' First see if the setting is already known?
            For i As Integer = 0 To m_Categories.Count - 1
                ' The match is case-insensitive. The VarName setter replaces an existing setting
                ' or appends a new one.
                If (m_Categories(i).sCategoryName.ToLower() = sCategory.ToLower()) Then
                    m_Categories(i).Settings.VarName(sVarName) = sValue
                    If m_bForceSave Then Write()
                    Return True
                End If
            Next
            ' Setting not previously held, so add it.
            Dim cat As Category = m_Categories.Find(sCategory)
            If (cat.sCategoryName = Nothing) Then
                cat = New Category()
                cat.sCategoryName = sCategory
                cat.Settings = New SettingsCollection()
                cat = m_Categories.Add(cat)
            End If
            Dim Setting As Setting = cat.Settings(sVarName)
            If (Setting.sVarName = Nothing) Then
                Setting = New Setting()
                Setting.sVarName = sVarName
                Setting.sValue = sValue
                cat.Settings.Add(Setting)
            Else
                ' Setting was already being remembered, so just assign new value (name already filled in).
                Setting.sValue = sValue
            End If
            If m_bForceSave Then Write()
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Settings collections are reference objects shared by every copy of a Category, so clearing
    ''' them empties them for all holders.
    ''' </summary>
    Public Sub ClearAll()
        For Each acat As Category In m_Categories
            acat.Settings.Clear()
        Next
        m_Categories.Clear()
    End Sub

    Private Function Load(ByVal sFilename As String) As Boolean
        Dim xtr As Xml.XmlTextReader = Nothing
        Try
            xtr = New Xml.XmlTextReader(sFilename)
            ' DTDs are skipped and no external resources are resolved while reading.
            xtr.DtdProcessing = Xml.DtdProcessing.Ignore
            xtr.XmlResolver = Nothing
            ' Need to set whitespace handling to none, 
            ' or xtr will treat the whitespace in between
            ' the xml nodes as a node itself. 
            xtr.WhitespaceHandling = System.Xml.WhitespaceHandling.None
            ' Entries held only in memory are lost from here on.
            ClearAll()
            Dim cat As Category
            Dim st As Setting
            Dim blnKeepDoingCats As Boolean
            Dim blnKeepDoingVars As Boolean
            While xtr.Read()
                If (xtr.NodeType = Xml.XmlNodeType.Element) Then
                    ' The root name is kept lower-cased, so a later Save writes the root element
                    ' in lower case.
                    m_sRootTitle = xtr.LocalName.ToLower()
                    ' An empty root element has no end element.
                    blnKeepDoingCats = Not xtr.IsEmptyElement
                    While blnKeepDoingCats
                        If Not xtr.Read() Then
                            xtr.Close()
                            Return False
                        End If
                        If (xtr.NodeType = Xml.XmlNodeType.EndElement) Then ' finished with the root element.
                            blnKeepDoingCats = False
                        Else
                            If (xtr.NodeType = Xml.XmlNodeType.Element) Then  '  Category element
                                cat = New Category()
                                cat.sCategoryName = Xml.XmlConvert.DecodeName(xtr.LocalName)
                                cat.Settings = New SettingsCollection()
                                m_Categories.Add(cat)
                                ' An empty category element has no end element.
                                blnKeepDoingVars = Not xtr.IsEmptyElement
                                While blnKeepDoingVars
                                    If Not xtr.Read() Then
                                        xtr.Close()
                                        Return False
                                    End If
                                    ' Only the end tag named like the category ends it. End tags
                                    ' of setting elements fall to the Else branch and are skipped.
                                    If ((xtr.NodeType = Xml.XmlNodeType.EndElement) _
                                        And (Xml.XmlConvert.DecodeName(xtr.LocalName).ToLower() = cat.sCategoryName.ToLower())) Then
                                        '  Finished with this Category
                                        blnKeepDoingVars = False
                                    Else
                                        If (xtr.NodeType = Xml.XmlNodeType.Element) Then  '  Setting Value element
                                            st = New Setting()
                                            st.sVarName = Xml.XmlConvert.DecodeName(xtr.LocalName)
                                            ' Skips forward to the setting's text node, or to its
                                            ' end tag when it is empty. An empty element, or an
                                            ' empty one with an end tag, gives the value "".
                                            If Not xtr.IsEmptyElement Then
                                                Do
                                                    If Not xtr.Read() Then
                                                        xtr.Close()
                                                        Return False
                                                    End If
                                                Loop Until (xtr.NodeType = Xml.XmlNodeType.Text) Or (xtr.NodeType = Xml.XmlNodeType.EndElement)
                                            End If
                                            '  Setting Value data
                                            st.sValue = xtr.Value
                                            cat.Settings.Add(st)
                                        End If ' Else finished with this setting element.
                                    End If
                                End While
                            End If
                        End If
                    End While
                    ' The loop above ends on the root's end tag, so the whole file has been read.
                    xtr.Close()
                    Return True
                ElseIf (xtr.NodeType = Xml.XmlNodeType.Comment) Then
                    ' The comment is kept so Save can write it back before the root element.
                    m_sComment = xtr.Value
                ElseIf ((xtr.NodeType = Xml.XmlNodeType.EndElement) AndAlso (xtr.LocalName.ToLower() = m_sRootTitle.ToLower())) Then
                    xtr.Close()
                    Return True
                End If
            End While
            xtr.Close()

        Catch ex As Exception
            MsgBox("Exception reading XML data for file: " & sFilename & vbCrLf & ex.ToString)
            If xtr IsNot Nothing Then
                Try
                    xtr.Close()
                Catch xEx As Exception
                End Try
            End If
        End Try

    End Function

    Private Function Save(ByVal sFileName As String) As Boolean
        ' With a Nothing encoding, XmlTextWriter writes UTF-8 and omits the encoding attribute. An
        ' existing file is overwritten.
        Dim xtw As New Xml.XmlTextWriter(sFileName, Nothing)
        Try
            xtw.Indentation = 1
            xtw.IndentChar = Chr(9)
            xtw.Formatting = Xml.Formatting.Indented
            xtw.WriteStartDocument()
            If (m_sComment <> "") Then xtw.WriteComment(m_sComment)
            xtw.WriteStartElement(m_sRootTitle)
            For Each cat As Category In m_Categories
                ' Names are encoded as XML names, so "Main Form" is written as Main_x0020_Form and
                ' Load decodes it back.
                xtw.WriteStartElement(Xml.XmlConvert.EncodeLocalName(cat.sCategoryName))
                For Each st As Setting In cat.Settings
                    ' Empty values are not written, so after a reload the setting is missing and
                    ' ReadSetting returns its default. E.g. SetSetting("A", "B", "") and then, after a
                    ' reload, ReadSetting("A", "B", "5") gives "5".
                    If (st.sValue <> "") Then xtw.WriteElementString(Xml.XmlConvert.EncodeLocalName(st.sVarName), st.sValue)
                Next
                ' A category with no written settings comes out as a self-closing element.
                xtw.WriteEndElement()
            Next
            xtw.WriteEndElement()
            xtw.WriteEndDocument()
        Finally
            ' The file is released even when writing throws, so a later save can replace it.
            xtw.Close()
        End Try
        Return True
    End Function

    ' Accessor properties
    Public ReadOnly Property NumCategories() As Integer
        Get
            Try
                Return m_Categories.Count
            Catch ex As Exception
            End Try
            Return 0
        End Get
    End Property

    ' Accessor properties
    Default Public ReadOnly Property NumSettings(ByVal nCat As Integer) As Integer
        Get
            Try
                ' An out-of-range index gives a default Category whose Settings is Nothing. The
                ' resulting exception is caught, and 0 is returned.
                Return m_Categories(nCat).Settings.Count
            Catch ex As Exception
            End Try
            Return 0
        End Get
    End Property
    Public Function GetValue(ByVal nCategory As Integer,
                             ByVal nSetting As Integer,
                             ByRef sCategory As String,
                             ByRef sVarName As String,
                             ByRef sValue As String) As Boolean
        Try
            ' For an out-of-range nCategory, cat.Settings is Nothing, so the next line throws and
            ' False is returned. An out-of-range nSetting also returns False.
            Dim cat As Category = m_Categories(nCategory)
            If (nSetting < 0) Or (nSetting >= cat.Settings.Count) Then Return False
            sCategory = cat.sCategoryName
            sVarName = cat.Settings.GetSetting(nSetting).sVarName
            sValue = cat.Settings.GetSetting(nSetting).sValue
            Return True
        Catch ex As Exception
        End Try
        Return False
    End Function
    Public ReadOnly Property GetCategory(ByVal nIndex As Integer) As String
        Get
            Try
                ' An out-of-range index gives a default Category, so the result is Nothing. "" is
                ' only returned after an exception.
                Return m_Categories(nIndex).sCategoryName
            Catch ex As Exception
            End Try
            Return ""
        End Get
    End Property

#Region " Custom data-structures "
    ''' <summary>
    ''' Category and Setting are structures, so the collections hold boxed copies. Changing a
    ''' retrieved one does not change the stored one; only the Settings reference is shared.
    ''' </summary>
    Private Structure Category
        Public sCategoryName As String
        Public Settings As SettingsCollection
    End Structure

    Private Structure Setting
        Public sVarName As String
        Public sValue As String
    End Structure

    ' Custom collections
    Private Class SettingsCollection
        Inherits CollectionBase

        'Constructor 
        Public Sub New()
        End Sub

        Public Function Add(ByVal newSetting As Setting) As Setting
            Dim Index As Integer = List.Add(newSetting)
            ' This returns a copy of what was stored, not the stored entry itself.
            Return CType(List(Index), Setting)
        End Function

        Public Function Delete(ByVal nIndex As Integer) As Boolean
            If (nIndex >= 0) And (nIndex < List.Count) Then
                List.RemoveAt(nIndex)
                Return True
            End If
            Return False
        End Function

        Public Function GetSetting(ByVal nIndex As Integer) As Setting
            ' Outside the range, this returns a default Setting with both fields Nothing.
            If (nIndex >= 0) And (nIndex < List.Count) Then Return CType(List(nIndex), Setting)
        End Function

        ''' <summary>
        ''' The match is case-insensitive. When nothing matches, a default Setting whose sVarName is
        ''' Nothing is returned.
        ''' </summary>
        Default Public ReadOnly Property Find(ByVal sSettingName As String) As Setting
            Get
                Dim hm As Setting
                For intCounter As Integer = 0 To List.Count - 1
                    hm = CType(List(intCounter), Setting)
                    If (hm.sVarName.ToLower() = sSettingName.ToLower()) Then Return hm
                Next
            End Get
        End Property

        Property VarName(ByVal sVarName As String) As String
            Get
                Dim hm As Setting
                For i As Integer = 0 To List.Count - 1
                    hm = CType(List(i), Setting)
                    If (hm.sVarName.ToLower() = sVarName.ToLower()) Then Return hm.sValue
                Next
                Return Nothing
            End Get
            Set(ByVal Value As String)
                Dim hm As Setting
                Dim nv As Setting
                For i As Integer = 0 To List.Count - 1
                    hm = CType(List(i), Setting)
                    If (hm.sVarName.ToLower() = sVarName.ToLower()) Then
                        nv = New Setting()
                        nv.sVarName = sVarName
                        nv.sValue = Value
                        ' The entry is replaced whole, because altering the unboxed copy would
                        ' leave the list unchanged.
                        List(i) = nv
                        Return
                    End If
                Next
                hm = New Setting()
                hm.sVarName = sVarName
                hm.sValue = Value
                Add(hm)
            End Set

        End Property
    End Class

    Private Class CategoryCollection
        Inherits CollectionBase

        'Constructor
        Public Sub New()
        End Sub

        Public Function Add(ByVal cat As Category) As Category
            Dim Index As Integer = List.Add(cat)
            Return CType(List(Index), Category)
        End Function

        Public Function Delete(ByVal nIndex As Integer) As Boolean
            If (nIndex >= 0) And (nIndex < List.Count) Then
                List.RemoveAt(nIndex)
                Return True
            End If
            Return False
        End Function

        Default Public ReadOnly Property GetCategory(ByVal nIndex As Integer) As Category
            Get
                ' Outside the range, this returns a default Category with Nothing name and
                ' settings.
                If (nIndex >= 0) And (nIndex < List.Count) Then _
                    Return CType(List(nIndex), Category)
            End Get
        End Property

        ''' <summary>
        ''' The match is case-insensitive. When nothing matches, a default Category whose name is
        ''' Nothing is returned.
        ''' </summary>
        Public Function Find(ByVal sCategoryName As String) As Category
            Dim cat As Category
            For i As Integer = 0 To List.Count - 1
                cat = CType(List(i), Category)
                If (cat.sCategoryName.ToLower() = sCategoryName.ToLower()) Then Return cat
            Next
        End Function
    End Class
#End Region

End Class
