' Loads entity class definitions from FGD text files into one sorted dictionary keyed by class
' name, then answers editor lookups against it. f_ParseFGD reads a file line by line and
' classifies each line with f_LineType. An @include line recurses into the named file, resolved
' against the including file's folder. A class header line builds a CFGDEntity whose name, size,
' color, sprite, model and description come from the f_Get* helpers. Any listed base classes must
' already be in the dictionary, because their fields, inputs and outputs are copied in before the
' body is read through f_GetField and its splitting helpers; LoadEntity, GetSizeOfEntity and the
' name lookups only work once that parse has filled the dictionary.
Imports System.IO


''' <summary>
''' Apart from m_EntityClasses, every piece of parsing state lives in locals and ByRef parameters.
''' Repeated or nested f_ParseFGD calls therefore all add to the same dictionary, and a later
''' definition of a class name replaces the earlier one.
''' </summary>
Public NotInheritable Class CFGDEntityLibrary_HalfLife

    '----------------------------------------------------------------------------------------
    'our library of fgd info
    '----------------------------------------------------------------------------------------
    Public m_EntityClasses As New SortedDictionary(Of String, CFGDEntity)

    '----------------------------------------------------------------------------------------
    'spawns a fgd class in the specified map-entity
    '----------------------------------------------------------------------------------------
    Public Sub LoadEntity(ByRef entity As CMapEntity, ByVal className As String)
        ' An unknown class name leaves the entity untouched. Otherwise classname is added first,
        ' then one property for each field with a non-empty default, in the dictionary's sorted
        ' key order. VB string equality treats Nothing as equal to an empty string, so a field
        ' whose line gave no default adds nothing.
        If Not (m_EntityClasses.ContainsKey(className)) Then Return

        entity.AddProperty("classname", className)
        Dim fgdClass As CFGDEntity
        fgdClass = m_EntityClasses(className)
        Dim entField As CFGDEntityLibrary_HalfLife.CFGDEntityField
        For Each key As String In fgdClass.m_fields.Keys
            entField = fgdClass.m_fields(key)
            If Not entField.m_defaultvalue = "" Then entity.AddProperty(key, fgdClass.m_fields(key).m_defaultvalue)
        Next

    End Sub

    '----------------------------------------------------------------------------------------
    'everthing out of the .fgd file goes right here
    '----------------------------------------------------------------------------------------

#Region "Class: Field"
    ''' <summary>
    ''' Holds one parsed field line of a class body. A base class and every class that inherits from
    ''' it share the same instance by reference, because f_ParseFGD adds the parent's field object
    ''' itself to the child's dictionaries.
    ''' </summary>
    Public Class CFGDEntityField

        ''' <summary>
        ''' f_GetField sets this from the parenthesised tag on a field line. It leaves
        ''' FieldTypeUnknown on a line whose tag it does not recognise, and
        ''' GetPropertyTypeAndFilters sends that value to its Case Else branch.
        ''' </summary>
        Public Enum EFGDFieldType
            FieldTypeUnknown = 0
            FieldTypeString = 1
            FieldTypeInteger = 2
            FieldTypeChoices = 3
            FieldTypeFlags = 4
            FieldTypeTarget_Source = 5
            FieldTypeTarget_Destination = 6
            FieldTypeColor = 7
            FieldTypeColor255 = 8
            FieldTypeStudio = 9
            FieldTypeSprite = 10
            FieldTypeSound = 11
            FieldTypeDecal = 12
            FieldTypeAngle = 13
            FieldTypeOrigin = 14
            FieldTypeVoid = 15
            FieldTypeBool = 16
            FieldTypeFloat = 17
            FieldTypeNode_Dest = 18
            FieldTypeFilterClass = 19
            FieldTypeVector = 20
            FieldTypeSideList = 21
            FieldTypeMaterial = 22
            FieldTypeVecLine = 23
            FieldTypeAxis = 24
            FieldTypeTarget_name_or_class = 25
            FieldTypeNPCClass = 26
            FieldTypePointEntityClass = 27
            FieldTypeScene = 28
        End Enum

        ''' <summary>
        ''' For input and output lines, f_ParseFGD strips the leading keyword and one following
        ''' character from this name before storing the field under it.
        ''' </summary>
        Public m_name As String          'Name of the field
        Public m_value As String
        Public m_description As String   'Description of field
        Public m_type As EFGDFieldType         'Value type of field

        ''' <summary>
        ''' Comes from the third colon-separated piece of the field line. It stays Nothing when the
        ''' line has fewer pieces, and LoadEntity treats Nothing the same as an empty default.
        ''' </summary>
        Public m_defaultvalue As String  'Default Value, if Any

        ''' <summary>
        ''' Returns three results through ByRef parameters: the editor property type, the map-entity
        ''' kinds the property applies to as an Or-combination of EMapEntityType values, and a
        ''' filter string. Every branch assigns all three, so callers can pass unassigned variables.
        ''' The filter is empty except for filter-class, NPC-class, point-entity-class and scene
        ''' fields. For example, a FieldTypeNPCClass field gives TypeChoices, Point only, and the
        ''' filter npc_.
        ''' </summary>
        Public Sub GetPropertyTypeAndFilters(ByRef propType As EEntityPropertyType, ByRef entityFilter As EMapEntityType, ByRef entityClassFilter As String)
            Select Case Me.m_type

                Case EFGDFieldType.FieldTypeAngle
                    propType = EEntityPropertyType.TypeAngle
                    entityFilter = EMapEntityType.Point Or EMapEntityType.Modeled
                    entityClassFilter = ""
                Case EFGDFieldType.FieldTypeAxis
                    propType = EEntityPropertyType.TypeTwoVectors
                    entityFilter = EMapEntityType.Point Or EMapEntityType.Modeled
                    entityClassFilter = ""
                ' Bool fields are offered as choices rather than getting a property type of their
                ' own.
                Case EFGDFieldType.FieldTypeBool
                    propType = EEntityPropertyType.TypeChoices
                    entityFilter = EMapEntityType.Point Or EMapEntityType.Modeled
                    entityClassFilter = ""
                Case EFGDFieldType.FieldTypeChoices
                    propType = EEntityPropertyType.TypeChoices
                    entityFilter = EMapEntityType.Point Or EMapEntityType.Modeled
                    entityClassFilter = ""
                Case EFGDFieldType.FieldTypeColor
                    propType = EEntityPropertyType.TypeInteger 'Obsolete, red or blue only
                    entityFilter = EMapEntityType.Point Or EMapEntityType.Modeled
                    entityClassFilter = ""
                Case EFGDFieldType.FieldTypeColor255
                    propType = EEntityPropertyType.TypeColor255
                    entityFilter = EMapEntityType.Point Or EMapEntityType.Modeled
                    entityClassFilter = ""
                Case EFGDFieldType.FieldTypeDecal
                    propType = EEntityPropertyType.TypeDecalName
                    entityFilter = EMapEntityType.Point Or EMapEntityType.Modeled
                    entityClassFilter = ""
                Case EFGDFieldType.FieldTypeFilterClass
                    propType = EEntityPropertyType.TypeChoices
                    entityFilter = EMapEntityType.Point
                    entityClassFilter = "filter_activator_name"
                Case EFGDFieldType.FieldTypeFlags
                    propType = EEntityPropertyType.TypeFlags
                    entityFilter = EMapEntityType.Point Or EMapEntityType.Modeled
                    entityClassFilter = ""
                Case EFGDFieldType.FieldTypeFloat
                    propType = EEntityPropertyType.TypeFloat
                    entityFilter = EMapEntityType.Point Or EMapEntityType.Modeled
                    entityClassFilter = ""
                Case EFGDFieldType.FieldTypeInteger
                    propType = EEntityPropertyType.TypeInteger
                    entityFilter = EMapEntityType.Point Or EMapEntityType.Modeled
                    entityClassFilter = ""
                Case EFGDFieldType.FieldTypeMaterial
                    propType = EEntityPropertyType.TypeString
                    entityFilter = EMapEntityType.Point Or EMapEntityType.Modeled
                    entityClassFilter = ""
                Case EFGDFieldType.FieldTypeNode_Dest
                    propType = EEntityPropertyType.TypeEntityName
                    entityFilter = EMapEntityType.Point Or EMapEntityType.Modeled
                    entityClassFilter = ""
                Case EFGDFieldType.FieldTypeNPCClass
                    propType = EEntityPropertyType.TypeChoices
                    entityFilter = EMapEntityType.Point
                    entityClassFilter = "npc_"
                Case EFGDFieldType.FieldTypeOrigin
                    propType = EEntityPropertyType.TypeVector
                    entityFilter = EMapEntityType.Point Or EMapEntityType.Modeled
                    entityClassFilter = ""
                Case EFGDFieldType.FieldTypePointEntityClass
                    propType = EEntityPropertyType.TypeChoices
                    entityFilter = EMapEntityType.Point
                    entityClassFilter = "item_"
                ' Scene fields reuse the sound-name property type, and their filter string holds
                ' .vcd rather than a class name.
                Case EFGDFieldType.FieldTypeScene
                    propType = EEntityPropertyType.TypeSoundName
                    entityFilter = EMapEntityType.Point
                    entityClassFilter = ".vcd"
                ' Side lists are the only type limited to brush entities.
                Case EFGDFieldType.FieldTypeSideList
                    propType = EEntityPropertyType.TypeBrushFaces
                    entityFilter = EMapEntityType.Brush
                    entityClassFilter = ""
                Case EFGDFieldType.FieldTypeSound
                    propType = EEntityPropertyType.TypeSoundName
                    entityFilter = EMapEntityType.Point
                    entityClassFilter = ""
                Case EFGDFieldType.FieldTypeSprite
                    propType = EEntityPropertyType.TypeSpriteName
                    entityFilter = EMapEntityType.Point
                    entityClassFilter = ""
                Case EFGDFieldType.FieldTypeString
                    propType = EEntityPropertyType.TypeString
                    entityFilter = EMapEntityType.Point Or EMapEntityType.Modeled
                    entityClassFilter = ""
                Case EFGDFieldType.FieldTypeStudio
                    propType = EEntityPropertyType.TypeModelName
                    entityFilter = EMapEntityType.Point
                    entityClassFilter = ""
                Case EFGDFieldType.FieldTypeTarget_Destination
                    propType = EEntityPropertyType.TypeEntityName
                    entityFilter = EMapEntityType.Point Or EMapEntityType.Modeled
                    entityClassFilter = ""
                Case EFGDFieldType.FieldTypeTarget_name_or_class
                    propType = EEntityPropertyType.TypeNameOrClass
                    entityFilter = EMapEntityType.Point Or EMapEntityType.Modeled
                    entityClassFilter = ""
                Case EFGDFieldType.FieldTypeTarget_Source
                    propType = EEntityPropertyType.TypeEntityName
                    entityFilter = EMapEntityType.Point Or EMapEntityType.Modeled
                    entityClassFilter = ""
                Case EFGDFieldType.FieldTypeVecLine
                    propType = EEntityPropertyType.TypeVector
                    entityFilter = EMapEntityType.Point Or EMapEntityType.Modeled
                    entityClassFilter = ""
                Case EFGDFieldType.FieldTypeVector
                    propType = EEntityPropertyType.TypeVector
                    entityFilter = EMapEntityType.Point Or EMapEntityType.Modeled
                    entityClassFilter = ""
                ' This is the only branch whose entity filter is EMapEntityType.Unknown.
                Case EFGDFieldType.FieldTypeVoid
                    propType = EEntityPropertyType.TypeVoid
                    entityFilter = EMapEntityType.Unknown
                    entityClassFilter = ""
                ' FieldTypeUnknown is the only enum value not listed above, so it lands here and
                ' is treated as a plain string.
                Case Else
                    propType = EEntityPropertyType.TypeString
                    entityFilter = EMapEntityType.Point Or EMapEntityType.Modeled
                    entityClassFilter = ""
            End Select
        End Sub

        ''' <summary>
        ''' Returns only the property type from GetPropertyTypeAndFilters; both filters are discarded.
        ''' </summary>
        Public ReadOnly Property PropertyType() As EEntityPropertyType
            Get
                Dim entityType As EMapEntityType
                Dim classFilter As String = ""
                Dim propType As EEntityPropertyType
                GetPropertyTypeAndFilters(propType, entityType, classFilter)
                Return propType
            End Get
        End Property

        Public m_choices As New List(Of CFGDChoice)   'if this field is a CHOICE, this is where we keep track of them
        Public m_flags As New List(Of CFGDFlags)      'if this field is a FLAG, this is where we keep track of them

        Public m_studio As String                     'This is how we display a studio model for an entity
        Public m_sprite As String                     'How we display a sprite in 3d space
        Public m_sound As String
        Public m_helpText As String = ""              'Helpful Information

        '-----------------------------------------------------------------
        'get the name of an item's choice text, given a value, i.e. 0 = "easy"
        '-----------------------------------------------------------------
        Public Function f_GetChoiceName(ByVal value As String) As String
            ' Scans m_choices in file order and returns the text of the first choice whose value
            ' or text equals the argument, so a choice name passed in comes straight back. With
            ' choices 0:"Easy" and 1:"Hard", both "1" and "Hard" give "Hard". Any other input
            ' gives an empty string.
            For Each choice As CFGDChoice In m_choices
                If choice.m_optionValue = value Or choice.m_optionText = value Then
                    Return choice.m_optionText
                End If
            Next
            Return ""
        End Function

        '-----------------------------------------------------------------
        'get the value of an item's choice text, given a name, i.e. "easy" = 1
        '-----------------------------------------------------------------
        Public Function f_GetChoiceValue(ByVal name As String) As String
            ' Does the reverse of f_GetChoiceName but matches on text only. With the same two
            ' choices, "Hard" gives "1" while "1" gives an empty string. Callers cannot tell that
            ' empty result apart from a choice whose stored value is itself empty.
            For Each choice As CFGDChoice In m_choices
                If choice.m_optionText = name Then
                    Return choice.m_optionValue
                End If
            Next
            Return ""
        End Function

        '-----------------------------------------------------------------
        'get the value of a flag, given it's name
        '    NOTE: attention to this routine is requested.. might need to be care
        '          with the scenario that the spawnflags default value does not
        '          start OR with 1.. not sure
        '-----------------------------------------------------------------
        Public Function f_GetFlagValue(ByVal name As String) As Integer
            ' The first flag with matching text wins. A result of 0 means either no flag has that
            ' name or the matching flag's value failed CInt in f_GetField, since such a flag keeps
            ' the Integer default of 0.
            For Each flag As CFGDFlags In m_flags
                If flag.m_optionText = name Then
                    Return flag.m_optionValue
                End If
            Next
            Return 0
        End Function

    End Class
#End Region

    '----------------------------------------------------------------------------------------
    'parses the FGD file.. can be recursively called for '@include' directives
    '
    '   param1: file to parse
    '   param2: return parameter, success report text
    '----------------------------------------------------------------------------------------
    Public Function f_ParseFGD(ByVal filename As String, ByRef message As String) As Boolean


        ' Each parse error is signalled by setting sError and throwing, so the Catch only has to
        ' clear this flag. The single report after the Try then builds the failure or success text
        ' from it.
        Dim bSuccess As Boolean = True

        ' A missing file appends one line to message and returns before any reader is opened. This
        ' is the only failure path that keeps the text the caller had already gathered.
        If Not File.Exists(filename) Then
            message &= "Unable to find specified .fgd file: " & filename
            Return False     'missing .fgd file
        End If
        Dim reader As StreamReader = Nothing  'stream to read from, when parsing the file
        Dim lineNumber As Integer = 0         'current "LINE" # being processed, keep track of
        ' Holds the reason shown on failure. Paths that throw without setting it, such as a bad
        ' line inside a choices or flags block, report this default text.
        Dim sError As String = "Unknown reason" 'error string (returned if something breaks.. hopefully never!)

        ' Included files are resolved against this folder. An @include path is therefore relative
        ' to the file that names it, not to the process working directory.
        Dim dirName As String = New FileInfo(filename).DirectoryName

        message &= "Parsing FDG file: " & filename & Chr(13) & Chr(10)

        Try

            'set when a field's help text continues on the following lines
            Dim helpContinued As Boolean

            'open a handle to the file
            lineNumber = 1
            ' The Finally below closes this reader whether the loop ends at end of file or through
            ' an exception, including the one thrown after a nested file fails.
            reader = New StreamReader(filename)
            ' The loop reads one line ahead. Each pass handles the current sLine and then reads
            ' the next one at the bottom. Class-body code that consumes lines itself leaves sLine
            ' on the last line it used, usually the class's close bracket, before that bottom
            ' read.
            Dim sLine As String = reader.ReadLine()
            'iterate through each line of the .fgd file, watching for a blank line or a sub @include
            While f_LineType(sLine) <> EFGDLineType.LineTypeEOF

                Dim lineType As EFGDLineType = f_LineType(sLine)
                ' Top-level lines of kinds not listed here are ignored, because the Select has no
                ' Case Else. These include stray brackets, quoted help lines, digit-led lines and
                ' unrecognised text.
                Select Case lineType
                    Case EFGDLineType.LineTypeEmpty

                    Case EFGDLineType.LineTypeIncludeFile

                        'parameters for recursion
                        Dim incFilename As String = sLine.Substring(sLine.IndexOf(ChrW(34)))
                        ' With the Substring above, a line @include "base.fgd" becomes base.fgd
                        ' and is opened as dirName\base.fgd. A line with no quote makes IndexOf
                        ' return -1, Substring throw, and the Catch turn that into a failed parse.
                        incFilename = incFilename.Trim(ChrW(34))

                        'recursively call f_ParseFGD
                        If Not (f_ParseFGD(dirName & "\" & incFilename, message)) Then
                            ' The nested call shares m_EntityClasses and message. Classes it
                            ' loaded stay in the dictionary even though this file then reports
                            ' failure.
                            sError = "Corrupt parent FGD"
                            Throw New Exception
                        End If

                    Case EFGDLineType.LineTypeSolidClass, EFGDLineType.LineTypeBaseClass, EFGDLineType.LineTypePointClass, EFGDLineType.LineTypeNPCClass, EFGDLineType.LineTypeFilterClass
                        'primary loop to proccess the "class" data.
                        '   for reference, the file should look something like this:
                        '
                        'Sample / Standard Input "helper_trigger" base class
                        '@SolidClass base(Targetx, Worldoriginx) = helper_trigger : "A solid trigger." 
                        '[
                        '	"StartDisabled"(choices) : "Start Disabled" : 0 : "Inctv or disabld at spwn" =
                        '	[
                        '		0: "Enabled"
                        '		1: "Disabled"
                        '	]
                        '	"desiredstate" : "Enable or Disable" : : "Sets the trigger to be enabled or disabled, depending on what's passed in."
                        '	output OnTouching(void) : "Fired whenever touched by an activating entity.  " + "To work properly, the trigger's StartDisabled flag must be set to '1'.  This allows the trigger to toggle its state."
                        '	output OnNotTouching(void) : "Fired when ready to start touching, and again whenever all activators stop touching. The logic_measure_movement entity uses this to measure speed.  To work properly, the trigger's StartDisabled flag must be set to '1'.  This allows the trigger to toggle its state."
                        '	output OnStartTouch(void) : "Fired when first touched by a valid activating entity.  It will not fire again until after it has been 'untouched' by all activators."
                        '	input EnableRefire(void) : "If the trigger's OnStartTouch has been fired and is disabled, this will enable it to fire again."
                        '	input DisableAndEndTouch(void) : "If the trigger is touched, this disables the trigger and fires OnEndTouch."
                        '	input EndTouch(void) : "If the trigger is touched, fires OnEndTouch. May immedietly call EnableRefire if desiredstate is set to enabled (1)."
                        ']


                        '   expected parsing routine is as follows:
                        '     String: type, name, options (ENTITY CLASS DECLARATION)
                        '     String: "["
                        '     String: field name, displayname, type, help
                        '       optional FLAGS/Choices
                        '     String: "]


                        'Create new class object

                        Dim fgdClass As CFGDEntity = New CFGDEntity
                        ' f_GetName takes the first token after the first equals sign. A header
                        ' with no equals sign, or with one at position 0, gives an empty name and
                        ' aborts the whole file.
                        fgdClass.m_className = f_GetName(sLine)
                        If fgdClass.m_className = "" Then
                            sError = "Class missing name"
                            Throw New Exception
                        End If
                        Dim bFailed As Boolean = False
                        ' Missing size( or color( tags are not failures; they leave Nothing, which
                        ' base inheritance further down may fill. Only a tag that is present but
                        ' malformed sets bFailed and aborts.
                        fgdClass.m_size = f_GetSize(sLine, bFailed)      'get size information
                        If bFailed Then
                            sError = "corrupt size field"
                            Throw New Exception
                        End If
                        bFailed = False
                        fgdClass.m_color = f_GetColor(sLine, bFailed)    'get color information
                        If bFailed Then
                            sError = "corrupt color field"
                            Throw New Exception
                        End If

                        ' The bFailed result of neither helper is tested. A malformed iconsprite(
                        ' or studio( value is stored as Nothing or an empty string, and parsing
                        ' continues.
                        fgdClass.m_iconSprite = f_GetIconSprite(sLine, bFailed)
                        fgdClass.m_studioModel = f_GetStudio(sLine, bFailed)


                        ' Base classes get no description. Every other header type stores the
                        ' quoted text after its first colon and sets the class type that matches
                        ' the line type.
                        Select Case lineType
                            Case EFGDLineType.LineTypeBaseClass
                                fgdClass.m_classType = EFGDClassType.ClassTypeBase
                            Case EFGDLineType.LineTypePointClass
                                fgdClass.m_description = Me.f_GetDescription(sLine)
                                fgdClass.m_classType = EFGDClassType.ClassTypePoint
                            Case EFGDLineType.LineTypeSolidClass
                                fgdClass.m_description = Me.f_GetDescription(sLine)
                                fgdClass.m_classType = EFGDClassType.ClassTypeSolid
                            Case EFGDLineType.LineTypeNPCClass
                                fgdClass.m_description = Me.f_GetDescription(sLine)
                                fgdClass.m_classType = EFGDClassType.ClassTypeNPC
                            Case EFGDLineType.LineTypeFilterClass
                                fgdClass.m_description = Me.f_GetDescription(sLine)
                                fgdClass.m_classType = EFGDClassType.ClassTypeFilter
                        End Select


                        'get any bases
                        If sLine.ToLower.IndexOf("base(") > 1 Then
                            ' The base( test just above runs on the lower-cased line and needs the
                            ' tag past position 1, which any header starting with an @ keyword
                            ' satisfies. Bases are applied in the order listed. Color and size
                            ' come from the first base that has them, and only when the header
                            ' gave none. Fields, inputs and outputs from a later base replace
                            ' same-named ones from an earlier base.
                            Dim bases As New ArrayList
                            If f_GetBases(sLine, bases) Then
                                For Each strBase As String In bases
                                    ' A base must already be in m_EntityClasses, either from
                                    ' earlier in this file or from an included file parsed before
                                    ' this line. A base named before it is defined fails the whole
                                    ' parse.
                                    If m_EntityClasses.ContainsKey(strBase) Then
                                        Dim parent As CFGDEntity = m_EntityClasses(strBase)
                                        If fgdClass.m_color Is Nothing And Not (parent.m_color Is Nothing) Then
                                            fgdClass.m_color = parent.m_color
                                        End If
                                        If fgdClass.m_size Is Nothing And Not (parent.m_size Is Nothing) Then
                                            fgdClass.m_size = parent.m_size
                                        End If

                                        'copy all variables from the inherited class to this one
                                        Dim entField As CFGDEntityLibrary_HalfLife.CFGDEntityField
                                        ' Remove followed by Add replaces an entry with the same
                                        ' name. Because the dictionary is sorted by key, this
                                        ' changes only which object the name maps to, never the
                                        ' order in which fields are listed.
                                        For Each entField In parent.m_fields.Values
                                            If fgdClass.m_fields.ContainsKey(entField.m_name) Then
                                                fgdClass.m_fields.Remove(entField.m_name)
                                                fgdClass.m_fields.Add(entField.m_name, entField)
                                            Else
                                                fgdClass.m_fields.Add(entField.m_name, entField)
                                            End If
                                        Next

                                        'copy all outputs from the inherited class to this one
                                        For Each entField In parent.m_outputs.Values
                                            If fgdClass.m_outputs.ContainsKey(entField.m_name) Then
                                                fgdClass.m_outputs.Remove(entField.m_name)
                                                fgdClass.m_outputs.Add(entField.m_name, entField)
                                            Else
                                                fgdClass.m_outputs.Add(entField.m_name, entField)
                                            End If
                                        Next

                                        'copy all inputs from the inherited class to this one
                                        For Each entField In parent.m_inputs.Values
                                            If fgdClass.m_inputs.ContainsKey(entField.m_name) Then
                                                fgdClass.m_inputs.Remove(entField.m_name)
                                                fgdClass.m_inputs.Add(entField.m_name, entField)
                                            Else
                                                fgdClass.m_inputs.Add(entField.m_name, entField)
                                            End If
                                        Next
                                    Else
                                        sError = "Class inheriting non-existing parent"
                                        Throw New Exception
                                    End If

                                Next
                            End If
                        End If

                        ' The body is skipped only when [] appears after position 0 of the header,
                        ' as in a class declared with an empty body on one line. Otherwise the
                        ' following lines are read as the body, even when the header holds neither
                        ' bracket.
                        If sLine.IndexOf("[]") <= 0 Then


                            'save this positions in case of error
                            Dim bodyLineNumber As Integer = lineNumber
                            ' True when the class line ends with its "[", else False until a
                            ' line starting with "[" arrives. Help text seen before that goes to
                            ' the class description, and a field line seen before it ends the
                            ' body after that one field.
                            Dim inBracket As Boolean = sLine.TrimEnd().EndsWith("[")
                            ' Remembers the last field read, so that quoted help lines inside the
                            ' brackets are appended to its help text. Help lines inside the
                            ' brackets that come before any field are dropped.
                            Dim prevTargetField As CFGDEntityLibrary_HalfLife.CFGDEntityField = Nothing

                            ' Runs until a close bracket, or until a field line read while not
                            ' inside brackets. End of file inside the body is classified as EOF,
                            ' reaches Case Else, and fails with an error naming the class.
                            While True
                                sLine = reader.ReadLine()
                                bodyLineNumber += 1

                                Select Case f_LineType(sLine)
                                    Case EFGDLineType.LineTypeCloseBracket
                                        inBracket = False
                                        Exit While
                                    Case EFGDLineType.LineTypeEmpty

                                    Case EFGDLineType.LineTypeOpenBracket
                                        inBracket = True
                                    Case EFGDLineType.LineTypeHelpText
                                        'parse the sub into name, value & help

                                        sLine = sLine.Trim()
                                        sLine = sLine.Trim(ChrW(34))
                                        If Not inBracket Then
                                            ' Before the opening bracket, help lines extend the
                                            ' class description, joined with no separator between
                                            ' them.
                                            fgdClass.m_description &= sLine
                                        Else
                                            If Not (prevTargetField Is Nothing) Then
                                                prevTargetField.m_helpText &= sLine
                                            End If
                                        End If

                                    Case EFGDLineType.LineTypeUnknown
                                        ' Each field line gets a fresh object. Inherited entries
                                        ' are shared with the parent, so a field is never edited
                                        ' in place here; it is only replaced.
                                        Dim newField As CFGDEntityLibrary_HalfLife.CFGDEntityField = New CFGDEntityLibrary_HalfLife.CFGDEntityField
                                        ' f_GetField may read more lines itself (choices and
                                        ' multi-line flags, through their "]"), moving the shared
                                        ' reader and bodyLineNumber on.
                                        If f_GetField(reader, bodyLineNumber, sLine, newField, sError, helpContinued) Then

                                            ' GetPieces sets helpContinued when any
                                            ' colon-separated piece of the field line ended with a
                                            ' plus. Because sLine is passed ByRef, after a choices
                                            ' or multi-line flags field it holds that block's
                                            ' close bracket rather than the field line.
                                            If helpContinued Then

                                                Dim bContinued As Boolean = True
                                                While bContinued

                                                    sLine = reader.ReadLine()
                                                    bodyLineNumber += 1

                                                    ' A close bracket met here ends the continuation and
                                                    ' also marks the body as finished. The field is
                                                    ' still stored below, and the inBracket test after
                                                    ' that then leaves the body loop.
                                                    If Me.f_LineType(sLine) = EFGDLineType.LineTypeCloseBracket Then
                                                        inBracket = False
                                                        Exit While
                                                    End If

                                                    'parse the sub into name, value & help
                                                    sLine = sLine.Trim()
                                                    ' For example, a line "second part" + keeps
                                                    ' bContinued True; the plus, spaces and quotes are
                                                    ' trimmed and second part is appended. The next line
                                                    ' without a trailing plus is appended as well and
                                                    ' ends the loop.
                                                    If Not sLine.EndsWith("+") Then bContinued = False

                                                    sLine = sLine.Trim(ChrW(43))
                                                    sLine = sLine.Trim()
                                                    sLine = sLine.Trim(ChrW(34))    '--->  ASCII 34 is def: "
                                                    ' Literal backslash-n pairs in help text become real
                                                    ' line breaks. The continuation pieces are otherwise
                                                    ' joined with no separator.
                                                    sLine = sLine.Replace("\n", ChrW(13) & ChrW(10))
                                                    newField.m_helpText &= sLine

                                                    If Not bContinued Then Exit While


                                                End While

                                            End If

                                            ' f_GetField names every flags field spawnflags. This
                                            ' branch therefore fires when the class inherited a
                                            ' flags field from a base or declares a second flags
                                            ' block itself. A repeated field of any other type
                                            ' falls to the replacing branches below.
                                            If newField.m_type = CFGDEntityField.EFGDFieldType.FieldTypeFlags And fgdClass.m_fields.ContainsKey(newField.m_name) Then
                                                'multiple flag entries, parent and inherited class
                                                Dim previousField As CFGDEntityField = fgdClass.m_fields.Item(newField.m_name)
                                                ' A new field is built instead of appending to
                                                ' previousField.m_flags, so the parent's instance,
                                                ' shared by reference through inheritance, keeps its
                                                ' own flag list. Parent flags come first, then this
                                                ' class's, and duplicate bit values are not removed.
                                                ' Only type, name and flags are carried over.
                                                Dim mergedField As New CFGDEntityField()
                                                mergedField.m_type = CFGDEntityField.EFGDFieldType.FieldTypeFlags
                                                mergedField.m_name = previousField.m_name

                                                mergedField.m_flags.AddRange(previousField.m_flags)         'add previous flags...
                                                mergedField.m_flags.AddRange(newField.m_flags)              'add new flags...
                                                fgdClass.m_fields.Remove(newField.m_name)
                                                fgdClass.m_fields.Add(mergedField.m_name, mergedField)   'replace new field
                                            ElseIf newField.m_name.IndexOf("input") = 0 Then
                                                ' Substring(6) drops the keyword and the one
                                                ' character after it, so input Enable(void) yields
                                                ' the name Enable. The test only looks at the raw
                                                ' prefix, so any field name that begins with the
                                                ' lowercase letters input is handled the same way.
                                                newField.m_name = newField.m_name.Substring(6)
                                                ' Inputs and outputs keep their help in the
                                                ' description and clear m_helpText, so continuation
                                                ' text gathered above also ends up in the
                                                ' description.
                                                newField.m_description &= newField.m_helpText
                                                newField.m_helpText = ""

                                                If fgdClass.m_inputs.ContainsKey(newField.m_name) Then
                                                    fgdClass.m_inputs.Remove(newField.m_name)
                                                    fgdClass.m_inputs.Add(newField.m_name, newField)
                                                Else
                                                    fgdClass.m_inputs.Add(newField.m_name, newField)
                                                End If

                                            ElseIf newField.m_name.IndexOf("output") = 0 Then
                                                ' Seven characters covers the output keyword plus
                                                ' its space, so output OnTrigger(void) gives
                                                ' OnTrigger.
                                                newField.m_name = newField.m_name.Substring(7)
                                                newField.m_description &= newField.m_helpText
                                                newField.m_helpText = ""

                                                If fgdClass.m_outputs.ContainsKey(newField.m_name) Then
                                                    fgdClass.m_outputs.Remove(newField.m_name)
                                                    fgdClass.m_outputs.Add(newField.m_name, newField)
                                                Else
                                                    fgdClass.m_outputs.Add(newField.m_name, newField)
                                                End If
                                            Else
                                                'THIS IS WHERE ALL THE DUPLICATE VALUES ARE HANDLED
                                                If fgdClass.m_fields.ContainsKey(newField.m_name) Then
                                                    ' A field declared in the body replaces one
                                                    ' inherited from a base or declared earlier in the
                                                    ' same body; the later declaration wins.
                                                    fgdClass.m_fields.Remove(newField.m_name)
                                                    fgdClass.m_fields.Add(newField.m_name, newField)
                                                Else
                                                    fgdClass.m_fields.Add(newField.m_name, newField)
                                                End If

                                            End If


                                        Else
                                            ' f_GetField has already set sError when the tag was
                                            ' unknown. A bad line in a choices or flags block
                                            ' returns False without setting it, so the default
                                            ' reason is reported.
                                            Throw New Exception
                                        End If

                                        prevTargetField = newField
                                        If Not inBracket Then Exit While
                                    Case Else
                                        sError = "Error in:" & fgdClass.m_className
                                        ' Any other line kind here aborts the parse. This includes
                                        ' a class header, an include, a digit-led line outside a
                                        ' block, and end of file.
                                        Throw New Exception
                                End Select
                            End While  'closes off while looking for closing bracket

                            ' Inside a class body only bodyLineNumber advances (f_GetField moves it too,
                            ' through ByRef). An error thrown in the body therefore reports the
                            ' class header's line; lineNumber catches up only here.
                            lineNumber = bodyLineNumber

                        End If  'dont read sub list if []


                        'trap duplicate entries
                        If m_EntityClasses.ContainsKey(fgdClass.m_className) Then
                            ' A redefined class replaces the earlier entry and adds a note to
                            ' message. Classes that already inherited from the earlier definition
                            ' keep the field objects they took from it.
                            message &= "Duplicate entry found: " & fgdClass.m_className & Chr(13) & Chr(10)
                            m_EntityClasses.Remove(fgdClass.m_className)
                            m_EntityClasses.Add(fgdClass.m_className, fgdClass)
                        Else
                            m_EntityClasses.Add(fgdClass.m_className, fgdClass)
                        End If


                End Select


                sLine = reader.ReadLine()
                ' Counts every top-level read, including the final one that returns Nothing. Lines
                ' consumed inside a class body are added separately when bodyLineNumber is copied
                ' back.
                lineNumber += 1

            End While

        Catch ex As Exception
            bSuccess = False
        Finally
            ' Closes the reader whether the loop ended at end of file or by an exception.
            If Not (reader Is Nothing) Then reader.Close()
        End Try

        If Not bSuccess Then
            ' Assigns rather than appends, so on failure message holds only this file's report.
            ' Text gathered before, including a nested file's own failure report, is replaced. The
            ' line shown is lineNumber, which inside a class body still points at the class header.
            message = filename & " corrupted near line #" & lineNumber & Chr(13) & Chr(10)
            message &= sError
            Return False
        Else
            ' Appends to whatever message already held. A parent's report therefore lists each
            ' nested file's parsing line and success text, in the order the files were read.
            message &= " parsed successfully, " & lineNumber & " lines parsed."
            Return True
        End If


    End Function

    '------------------------------------------------------------------------------------------------------------------------------------
    'pass in raw name of entityclass, i.e.
    '     "BaseEntity : BaseName : etc "
    'will strip out the parent class name(s)
    '------------------------------------------------------------------------------------------------------------------------------------
    Private m_digits() As Char = {Chr(45), Chr(48), Chr(49), Chr(50), Chr(51), Chr(52), Chr(53), Chr(54), Chr(55), Chr(56), Chr(57)}   'contains all digits 0-9 and the minus -

    Private Function f_GetBases(ByRef sline As String, ByRef names As ArrayList) As Boolean

        Dim basesText As String
        basesText = sline.Substring(sline.IndexOf("base("))
        basesText = basesText.Substring(basesText.IndexOf("(") + 1, basesText.Length - 6)
        basesText = basesText.Substring(0, basesText.IndexOf(")"))
        If basesText.IndexOf(",") = -1 Then
            'ALWAYS use names.add()
            names.Add(basesText.Trim())
        Else
            Dim bases() As String = basesText.Split(CChar(","))
            For i As Integer = 0 To bases.Length - 1
                bases(i) = bases(i).Trim()
            Next
            names.AddRange(bases)
        End If

        Return True


    End Function

    ''' <summary>
    ''' Fills field from one field line. Returns False for an unknown type or a bad line inside a
    ''' choices or flags block. Type tags are tried in a fixed order and the first match wins. For
    ''' choices and multi-line flags it reads on through the block's "]", advancing SR and lineNumber.
    ''' </summary>
    Private Function f_GetField(ByRef SR As StreamReader, ByRef lineNumber As Integer, ByRef sLine As String, ByRef field As CFGDEntityField, ByRef sError As String, ByRef helpContinued As Boolean) As Boolean

        ' The two Replace calls let a tag written with inner spaces, such as ( integer ), still
        ' match (integer) below. A space before the opening parenthesis is left in place and
        ' becomes part of the field name.
        sLine = sLine.Trim
        sLine = sLine.Replace("( ", "(")
        sLine = sLine.Replace(" )", ")")
        ' Reset on every call, so a value left over from the previous field cannot start
        ' continuation reading. Only GetPieces can set it again.
        helpContinued = False

        ' Each tag is searched in the lower-cased line, so tags match in any case. Most tags must
        ' also come before the first colon, so the same word inside a description does not count.
        ' The flags, decal and void tests skip that colon check.
        Dim tagIndex As Integer = sLine.ToLower.IndexOf("(choices)")


        'read the name of the field
        'read the description
        'look for any choices

        'see if these field have extended help associated with them
        If tagIndex > 0 And tagIndex < sLine.IndexOf(":") Then
            ' With the header sample shown above the class loop, the name is the text before the
            ' tag, and GetPiecesChoices gives the description Start Disabled and the default 0.
            field.m_type = CFGDEntityLibrary_HalfLife.CFGDEntityField.EFGDFieldType.FieldTypeChoices
            field.m_name = sLine.Substring(0, tagIndex)
            Me.GetPiecesChoices(sLine, field.m_description, field.m_defaultvalue)

            ' Reads straight on into the block. Blank and bracket lines are skipped, and each
            ' digit-led or quoted line becomes one choice. The block's close bracket is consumed
            ' here, so the caller's body loop never sees it.
            sLine = SR.ReadLine()
            lineNumber += 1
            While True
                Select Case Me.f_LineType(sLine)
                    Case EFGDLineType.LineTypeCloseBracket
                        Exit While
                    Case EFGDLineType.LineTypeEmpty, EFGDLineType.LineTypeOpenBracket
                        'do nothing
                    Case EFGDLineType.LineTypeChoiceOrFlag, EFGDLineType.LineTypeHelpText

                        Dim choice As New CFGDChoice
                        Me.GetIndividualChoice(sLine, choice.m_optionText, choice.m_optionValue)
                        If Not (choice Is Nothing) Then field.m_choices.Add(choice)

                    ' A field line, a header or end of file before the close bracket makes the
                    ' whole field fail.
                    Case Else
                        Return False
                End Select

                sLine = SR.ReadLine()
                lineNumber += 1
            End While

            Return True
        End If

        tagIndex = sLine.ToLower.IndexOf("(string)")
        If tagIndex > 0 And tagIndex < sLine.IndexOf(":") Then
            field.m_type = CFGDEntityLibrary_HalfLife.CFGDEntityField.EFGDFieldType.FieldTypeString
            field.m_name = sLine.Substring(0, tagIndex)
            GetPieces(sLine, field.m_description, field.m_defaultvalue, field.m_helpText, helpContinued)
            Return True
        End If

        tagIndex = sLine.ToLower.IndexOf("(integer)")
        If tagIndex > 0 And tagIndex < sLine.IndexOf(":") Then
            field.m_type = CFGDEntityLibrary_HalfLife.CFGDEntityField.EFGDFieldType.FieldTypeInteger
            field.m_name = sLine.Substring(0, tagIndex)
            GetPieces(sLine, field.m_description, field.m_defaultvalue, field.m_helpText, helpContinued)
            Return True
        End If

        tagIndex = sLine.ToLower.IndexOf("(flags)")
        If tagIndex > 0 Then
            field.m_type = CFGDEntityLibrary_HalfLife.CFGDEntityField.EFGDFieldType.FieldTypeFlags
            ' The name written on the line is ignored, so every (flags) field is stored as
            ' spawnflags and merges with any earlier one in f_ParseFGD.
            field.m_name = "spawnflags"


            'is this a single-line spawn flag?
            If sLine.IndexOf("[") > 0 AndAlso sLine.IndexOf("]") > 0 Then

                'yes, just extract the value
                Dim flagText As String = sLine.Substring(sLine.IndexOf("[") + 1)
                ' For spawnflags(flags) = [ 1 : "Start off" : 0 ], the text after [ is trimmed of
                ' the closing bracket and spaces to 1 : "Start off" : 0. GetIndividualChoice then
                ' splits that into the text Start off, the value 1 and a default of off.
                flagText = flagText.Trim(ChrW(93))
                flagText = flagText.Trim()
                Dim flag As CFGDFlags = New CFGDFlags
                Dim svalue As String = ""
                Me.GetIndividualChoice(flagText, flag.m_optionText, svalue, flag.m_defaultSetting)
                Dim nFlagValue As Integer
                Try
                    ' A value that CInt rejects leaves nFlagValue at 0 and only logs a warning, so
                    ' the flag is still added with value 0.
                    nFlagValue = CInt(svalue)

                Catch ex As Exception
                    UTILITY.ConsoleMessage("spawnflag with non-integer value near line " & lineNumber, EConsoleMessageType.Warning)
                End Try
                flag.m_optionValue = nFlagValue

                If Not (flag Is Nothing) Then
                    field.m_flags.Add(flag)
                    Return True
                Else
                    Return False
                End If

            End If

            ' Reached when the line lacks either bracket, including the usual case where [ ends
            ' the header line or comes on the next line. Unlike choices, only digit-led lines are
            ' accepted here, so a quoted line inside a flags block fails the field.
            sLine = SR.ReadLine()
            lineNumber += 1
            While True
                Select Case Me.f_LineType(sLine)
                    Case EFGDLineType.LineTypeCloseBracket
                        Exit While
                    Case EFGDLineType.LineTypeEmpty, EFGDLineType.LineTypeOpenBracket
                        'do nothing
                    Case EFGDLineType.LineTypeChoiceOrFlag

                        Dim flag As CFGDFlags = New CFGDFlags
                        Dim svalue As String = ""
                        Me.GetIndividualChoice(sLine, flag.m_optionText, svalue, flag.m_defaultSetting)
                        Dim nFlagValue As Integer
                        Try
                            nFlagValue = CInt(svalue)

                        Catch ex As Exception
                            UTILITY.ConsoleMessage("spawnflag with non-integer value near line " & lineNumber, EConsoleMessageType.Warning)
                        End Try
                        flag.m_optionValue = nFlagValue
                        If Not (flag Is Nothing) Then field.m_flags.Add(flag)

                    Case Else
                        Return False
                End Select

                sLine = SR.ReadLine()
                lineNumber += 1
            End While

            Return True
        End If

        tagIndex = sLine.ToLower.IndexOf("(target_source)")
        If tagIndex > 0 And tagIndex < sLine.IndexOf(":") Then
            field.m_type = CFGDEntityLibrary_HalfLife.CFGDEntityField.EFGDFieldType.FieldTypeTarget_Source
            field.m_name = sLine.Substring(0, tagIndex)
            GetPieces(sLine, field.m_description, field.m_defaultvalue, field.m_helpText, helpContinued)
            Return True
        End If

        tagIndex = sLine.ToLower.IndexOf("(target_destination)")
        If tagIndex > 0 And tagIndex < sLine.IndexOf(":") Then
            field.m_type = CFGDEntityLibrary_HalfLife.CFGDEntityField.EFGDFieldType.FieldTypeTarget_Destination
            field.m_name = sLine.Substring(0, tagIndex)
            GetPieces(sLine, field.m_description, field.m_defaultvalue, field.m_helpText, helpContinued)
            Return True
        End If

        tagIndex = sLine.ToLower.IndexOf("(color)")
        If tagIndex > 0 And tagIndex < sLine.IndexOf(":") Then
            field.m_type = CFGDEntityLibrary_HalfLife.CFGDEntityField.EFGDFieldType.FieldTypeColor
            field.m_name = sLine.Substring(0, tagIndex)
            GetPieces(sLine, field.m_description, field.m_defaultvalue, field.m_helpText, helpContinued)
            Return True
        End If

        tagIndex = sLine.ToLower.IndexOf("(color255)")
        If tagIndex > 0 And tagIndex < sLine.IndexOf(":") Then
            field.m_type = CFGDEntityLibrary_HalfLife.CFGDEntityField.EFGDFieldType.FieldTypeColor255
            field.m_name = sLine.Substring(0, tagIndex)
            GetPieces(sLine, field.m_description, field.m_defaultvalue, field.m_helpText, helpContinued)
            Return True
        End If

        tagIndex = sLine.ToLower.IndexOf("(studio)")
        If tagIndex > 0 And tagIndex < sLine.IndexOf(":") Then
            field.m_type = CFGDEntityLibrary_HalfLife.CFGDEntityField.EFGDFieldType.FieldTypeStudio
            field.m_name = sLine.Substring(0, tagIndex)
            GetPieces(sLine, field.m_description, field.m_defaultvalue, field.m_helpText, helpContinued)
            Return True
        End If

        tagIndex = sLine.ToLower.IndexOf("(sprite)")
        If tagIndex > 0 And tagIndex < sLine.IndexOf(":") Then
            field.m_type = CFGDEntityLibrary_HalfLife.CFGDEntityField.EFGDFieldType.FieldTypeSprite
            field.m_name = sLine.Substring(0, tagIndex)
            GetPieces(sLine, field.m_description, field.m_defaultvalue, field.m_helpText, helpContinued)
            Return True
        End If

        tagIndex = sLine.ToLower.IndexOf("(sound)")
        If tagIndex > 0 And tagIndex < sLine.IndexOf(":") Then
            field.m_type = CFGDEntityLibrary_HalfLife.CFGDEntityField.EFGDFieldType.FieldTypeSound
            field.m_name = sLine.Substring(0, tagIndex)
            GetPieces(sLine, field.m_description, field.m_defaultvalue, field.m_helpText, helpContinued)
            Return True
        End If

        tagIndex = sLine.ToLower.IndexOf("(decal)")
        ' Decal fields take only a name. Their description and default stay unset because
        ' GetPieces is not called.
        If tagIndex > 0 Then
            field.m_type = CFGDEntityLibrary_HalfLife.CFGDEntityField.EFGDFieldType.FieldTypeDecal
            field.m_name = sLine.Substring(0, tagIndex)
            Return True
        End If

        tagIndex = sLine.ToLower.IndexOf("(angle)")
        If tagIndex > 0 And tagIndex < sLine.IndexOf(":") Then
            field.m_type = CFGDEntityLibrary_HalfLife.CFGDEntityField.EFGDFieldType.FieldTypeAngle
            field.m_name = sLine.Substring(0, tagIndex)
            GetPieces(sLine, field.m_description, field.m_defaultvalue, field.m_helpText, helpContinued)
            Return True
        End If

        tagIndex = sLine.ToLower.IndexOf("(origin)")
        If tagIndex > 0 And tagIndex < sLine.IndexOf(":") Then
            field.m_type = CFGDEntityLibrary_HalfLife.CFGDEntityField.EFGDFieldType.FieldTypeOrigin
            field.m_name = sLine.Substring(0, tagIndex)
            GetPieces(sLine, field.m_description, field.m_defaultvalue, field.m_helpText, helpContinued)
            Return True
        End If

        tagIndex = sLine.ToLower.IndexOf("(void)")
        ' With no colon check, a void line that has no colon at all still matches here and simply
        ' gets no description.
        If tagIndex > 0 Then
            field.m_type = CFGDEntityLibrary_HalfLife.CFGDEntityField.EFGDFieldType.FieldTypeVoid
            field.m_name = sLine.Substring(0, tagIndex)
            GetPieces(sLine, field.m_description, field.m_defaultvalue, field.m_helpText, helpContinued)
            Return True
        End If

        tagIndex = sLine.ToLower.IndexOf("(bool)")
        If tagIndex > 0 And tagIndex < sLine.IndexOf(":") Then
            field.m_type = CFGDEntityLibrary_HalfLife.CFGDEntityField.EFGDFieldType.FieldTypeBool
            field.m_name = sLine.Substring(0, tagIndex)
            GetPieces(sLine, field.m_description, field.m_defaultvalue, field.m_helpText, helpContinued)
            Return True
        End If

        tagIndex = sLine.ToLower.IndexOf("(float)")
        If tagIndex > 0 And tagIndex < sLine.IndexOf(":") Then

            field.m_type = CFGDEntityLibrary_HalfLife.CFGDEntityField.EFGDFieldType.FieldTypeFloat
            field.m_name = sLine.Substring(0, tagIndex)
            GetPieces(sLine, field.m_description, field.m_defaultvalue, field.m_helpText, helpContinued)
            Return True
        End If

        tagIndex = sLine.ToLower.IndexOf("(node_dest)")
        If tagIndex > 0 And tagIndex < sLine.IndexOf(":") Then
            field.m_type = CFGDEntityLibrary_HalfLife.CFGDEntityField.EFGDFieldType.FieldTypeNode_Dest
            field.m_name = sLine.Substring(0, tagIndex)
            GetPieces(sLine, field.m_description, field.m_defaultvalue, field.m_helpText, helpContinued)
            Return True
        End If

        tagIndex = sLine.ToLower.IndexOf("(filterclass)")
        If tagIndex > 0 And tagIndex < sLine.IndexOf(":") Then
            field.m_type = CFGDEntityLibrary_HalfLife.CFGDEntityField.EFGDFieldType.FieldTypeFilterClass
            field.m_name = sLine.Substring(0, tagIndex)
            GetPieces(sLine, field.m_description, field.m_defaultvalue, field.m_helpText, helpContinued)
            Return True
        End If

        tagIndex = sLine.ToLower.IndexOf("(vector)")
        If tagIndex > 0 And tagIndex < sLine.IndexOf(":") Then
            field.m_type = CFGDEntityLibrary_HalfLife.CFGDEntityField.EFGDFieldType.FieldTypeVector
            field.m_name = sLine.Substring(0, tagIndex)
            GetPieces(sLine, field.m_description, field.m_defaultvalue, field.m_helpText, helpContinued)
            Return True
        End If

        tagIndex = sLine.ToLower.IndexOf("(sidelist)")
        If tagIndex > 0 And tagIndex < sLine.IndexOf(":") Then
            field.m_type = CFGDEntityLibrary_HalfLife.CFGDEntityField.EFGDFieldType.FieldTypeSideList
            field.m_name = sLine.Substring(0, tagIndex)
            GetPieces(sLine, field.m_description, field.m_defaultvalue, field.m_helpText, helpContinued)
            Return True
        End If

        tagIndex = sLine.ToLower.IndexOf("(material)")
        If tagIndex > 0 And tagIndex < sLine.IndexOf(":") Then
            field.m_type = CFGDEntityLibrary_HalfLife.CFGDEntityField.EFGDFieldType.FieldTypeMaterial
            field.m_name = sLine.Substring(0, tagIndex)
            GetPieces(sLine, field.m_description, field.m_defaultvalue, field.m_helpText, helpContinued)
            Return True
        End If

        tagIndex = sLine.ToLower.IndexOf("(vecline)")
        If tagIndex > 0 And tagIndex < sLine.IndexOf(":") Then
            field.m_type = CFGDEntityLibrary_HalfLife.CFGDEntityField.EFGDFieldType.FieldTypeVecLine
            field.m_name = sLine.Substring(0, tagIndex)
            GetPieces(sLine, field.m_description, field.m_defaultvalue, field.m_helpText, helpContinued)
            Return True
        End If

        tagIndex = sLine.ToLower.IndexOf("(axis)")
        If tagIndex > 0 And tagIndex < sLine.IndexOf(":") Then
            field.m_type = CFGDEntityLibrary_HalfLife.CFGDEntityField.EFGDFieldType.FieldTypeAxis
            field.m_name = sLine.Substring(0, tagIndex)
            GetPieces(sLine, field.m_description, field.m_defaultvalue, field.m_helpText, helpContinued)
            Return True
        End If

        tagIndex = sLine.ToLower.IndexOf("(target_name_or_class)")
        If tagIndex > 0 And tagIndex < sLine.IndexOf(":") Then
            field.m_type = CFGDEntityLibrary_HalfLife.CFGDEntityField.EFGDFieldType.FieldTypeTarget_name_or_class
            field.m_name = sLine.Substring(0, tagIndex)
            GetPieces(sLine, field.m_description, field.m_defaultvalue, field.m_helpText, helpContinued)
            Return True
        End If

        tagIndex = sLine.ToLower.IndexOf("(npcclass)")
        If tagIndex > 0 And tagIndex < sLine.IndexOf(":") Then
            field.m_type = CFGDEntityLibrary_HalfLife.CFGDEntityField.EFGDFieldType.FieldTypeNPCClass
            field.m_name = sLine.Substring(0, tagIndex)
            GetPieces(sLine, field.m_description, field.m_defaultvalue, field.m_helpText, helpContinued)
            Return True
        End If

        tagIndex = sLine.ToLower.IndexOf("(pointentityclass)")
        If tagIndex > 0 And tagIndex < sLine.IndexOf(":") Then
            field.m_type = CFGDEntityLibrary_HalfLife.CFGDEntityField.EFGDFieldType.FieldTypePointEntityClass
            field.m_name = sLine.Substring(0, tagIndex)
            GetPieces(sLine, field.m_description, field.m_defaultvalue, field.m_helpText, helpContinued)
            Return True
        End If

        tagIndex = sLine.ToLower.IndexOf("(scene)")
        If tagIndex > 0 And tagIndex < sLine.IndexOf(":") Then
            field.m_type = CFGDEntityLibrary_HalfLife.CFGDEntityField.EFGDFieldType.FieldTypeScene
            field.m_name = sLine.Substring(0, tagIndex)
            GetPieces(sLine, field.m_description, field.m_defaultvalue, field.m_helpText, helpContinued)
            Return True
        End If


        'we've made it through everything without a catch
        sError = "Unknown field in: " & sLine
        ' Reached for any tag not in the list above. Returning False makes the caller throw, and
        ' the reason set here is what gets reported.
        field.m_type = CFGDEntityLibrary_HalfLife.CFGDEntityField.EFGDFieldType.FieldTypeUnknown
        field.m_name = sLine.Substring(0, tagIndex)
        GetPieces(sLine, field.m_description, field.m_defaultvalue, field.m_helpText, helpContinued)
        Return False

    End Function

    '------------------------------------------------------------------------------------------------------------------------------------
    'take a choice and convert it into a name/value/ dafaultvalue pair
    '------------------------------------------------------------------------------------------------------------------------------------
    Private Sub GetIndividualChoice(ByRef sLine As String, ByRef description As String, ByRef value As String, Optional ByRef isDefaultOn As Boolean = False)
        ' Splits on every colon and strips spaces and quotes from each piece. The first piece is
        ' the value and the second the text, so 1 : "Hard" gives value 1 and text Hard. A line
        ' with a single piece leaves both outputs untouched. A third piece that parses to a
        ' non-zero integer turns isDefaultOn on; nothing here ever turns it off. With four or more
        ' pieces, the third piece is not read.
        Dim pieces() As String
        pieces = sLine.Split(CChar(":"))
        For i As Integer = 0 To pieces.Length - 1
            pieces(i) = pieces(i).Trim()
            pieces(i) = pieces(i).Trim(ChrW(34))    '--->  ASCII 34 is def: "
        Next

        If pieces.Length > 1 Then
            description = pieces(1)
            value = pieces(0)
        End If

        Dim temp As Integer
        If pieces.Length = 3 Then
            If Integer.TryParse(pieces(2), temp) AndAlso temp <> 0 Then
                isDefaultOn = True
            End If
        End If

    End Sub

    '------------------------------------------------------------------------------------------------------------------------------------
    'Take a choice line and convert it into it's respective name/ value/ help
    '------------------------------------------------------------------------------------------------------------------------------------
    Private Sub GetPieces(ByRef sLine As String, ByRef description As String, ByRef defaultValue As String, ByRef helpText As String, ByRef helpContinued As Boolean)

        ' Splits a field line on colons. The piece after the tag is the description, the next is
        ' the default, and the rest is help text. For health(integer) : "Health" : 100 : "Hit
        ' points", this gives Health, 100 and Hit points. With one piece, all three outputs keep
        ' the values they had.
        Dim pieces() As String
        pieces = sLine.Split(CChar(":"))
        For i As Integer = 0 To pieces.Length - 1
            pieces(i) = pieces(i).Trim()
            ' Any piece ending in a plus sets helpContinued, not only the last piece, and nothing
            ' here clears it.
            If pieces(i).EndsWith("+") Then helpContinued = True

            pieces(i) = pieces(i).Trim(ChrW(43))
            pieces(i) = pieces(i).Trim()
            pieces(i) = pieces(i).Trim(ChrW(34))    '--->  ASCII 34 is def: "
        Next

        If pieces.Length = 2 Then
            description = pieces(1)
        ElseIf pieces.Length = 3 Then
            description = pieces(1)
            defaultValue = pieces(2)
        ElseIf pieces.Length >= 4 Then
            description = pieces(1)
            defaultValue = pieces(2)
            helpText = pieces(3)

            ' Help text that itself contained colons is rebuilt by joining the remaining pieces
            ' with a colon. After trimming, "Range: 0 to 10" comes back as Range:0 to 10, losing
            ' the space after the colon.
            If pieces.Length >= 5 Then
                For n As Integer = 4 To pieces.Length - 1
                    helpText &= ":" & pieces(n)
                Next
            End If

        End If


    End Sub

    '------------------------------------------------------------------------------------------------------------------------------------
    'Take a choices line and convert it into it's respective name/ value
    '------------------------------------------------------------------------------------------------------------------------------------
    Private Sub GetPiecesChoices(ByRef sLine As String, ByRef description As String, ByRef defaultValue As String)

        ' Uses the same split as GetPieces but also strips the = that ends a choices header, and
        ' never reads a fourth piece, so a choices field keeps no help text. For "Skill"(choices)
        ' : "Skill level" : 1 =, the last piece 1 = loses the = and then its space, giving the
        ' default 1. This depends on f_GetField having trimmed the line first, so that = is the
        ' last character.
        Dim pieces() As String
        pieces = sLine.Split(CChar(":"))
        For i As Integer = 0 To pieces.Length - 1
            pieces(i) = pieces(i).Trim(ChrW(61))    '--->  ASCII 61 is def: =
            pieces(i) = pieces(i).Trim()
            pieces(i) = pieces(i).Trim(ChrW(34))    '--->  ASCII 34 is def: "
        Next

        If pieces.Length = 2 Then
            description = pieces(1)
        ElseIf pieces.Length = 3 Then
            description = pieces(1)
            defaultValue = pieces(2)
        ElseIf pieces.Length >= 4 Then
            description = pieces(1)
            defaultValue = pieces(2)
        End If


    End Sub

    '------------------------------------------------------------------------------------------------------------------------------------
    'specific routine to get the icon sprite from an entity class line
    '------------------------------------------------------------------------------------------------------------------------------------
    Private Function f_GetIconSprite(ByVal line As String, ByRef bFailed As Boolean) As String

        ' Skipping ten characters lands on the opening parenthesis, which Substring(1, ...) then
        ' drops. For iconsprite("editor/light.vmt"), the cut gives the quoted path, the quotes are
        ' trimmed, and .vmt is removed, leaving editor/light. A closing parenthesis at index 2 or
        ' less fails the index > 2 test; no tag at all returns Nothing without failing.
        line = line.Trim
        Dim index As Integer = line.ToLower.IndexOf("iconsprite(")
        If index > 0 Then
            line = line.Substring(index + 10)
            index = line.IndexOf(")"c)
            If index > 2 Then
                line = line.Substring(1, index - 1)
                line = line.Trim(ChrW(34))
                bFailed = False
                line = line.Replace(".vmt", "")
                Return line
            Else
                bFailed = True
                Return Nothing
            End If
        End If
        bFailed = False
        Return Nothing
    End Function

    '------------------------------------------------------------------------------------------------------------------------------------
    'specific routine to get the studio model from an entity class line
    '------------------------------------------------------------------------------------------------------------------------------------
    Private Function f_GetStudio(ByVal line As String, ByRef bFailed As Boolean) As String

        ' Cuts the text the same way as f_GetIconSprite, but returns an empty string rather than
        ' Nothing and keeps any file extension. studio("models/a.mdl") gives models/a.mdl.
        ' studio() puts the closing parenthesis at index 1, fails the index > 2 test and reports
        ' bFailed.
        line = line.Trim
        Dim index As Integer = line.ToLower.IndexOf("studio(")
        If index > 0 Then
            line = line.Substring(index + 6)
            index = line.IndexOf(")"c)
            If index > 2 Then
                line = line.Substring(1, index - 1)
                line = line.Trim(ChrW(34))
                bFailed = False
                Return line
            Else
                bFailed = True
                Return ""
            End If
        End If
        bFailed = False
        Return ""
    End Function

    '------------------------------------------------------------------------------------------------------------------------------------
    'specific routine to get the color information from the entity line
    '------------------------------------------------------------------------------------------------------------------------------------
    Private Function f_GetColor(ByVal line As String, ByRef bFailed As Boolean) As CFGDColor
        ' For color(255 0 0), the text from the parenthesis is (255 0 0), the closing parenthesis
        ' sits at 8, and the cut gives 255 0 0, so R=255, G=0, B=0. Any piece CInt cannot convert,
        ' fewer than three pieces, or a doubled space that leaves an empty piece is caught and
        ' reported through bFailed.
        line = line.Trim
        Dim index As Integer = line.ToLower.IndexOf("color(")
        If index > 0 Then
            line = line.Substring(index + 5)
            index = line.IndexOf(")"c)
            If index > 2 Then
                line = line.Substring(1, index - 1).Trim
                Dim pieces() As String = line.Split(CChar(" "))
                Dim color As New CFGDColor
                Try
                    color.R = CInt(pieces(0))
                    color.G = CInt(pieces(1))
                    color.B = CInt(pieces(2))
                Catch ex As Exception
                    bFailed = True
                    Return Nothing
                End Try
                bFailed = False
                Return color
            Else
                bFailed = True
                Return Nothing
            End If
        End If
        bFailed = False
        Return Nothing
    End Function


    '------------------------------------------------------------------------------------------------------------------------------------
    'specific routine to get the size information from the entity line
    '------------------------------------------------------------------------------------------------------------------------------------
    Private Function f_GetSize(ByVal line As String, ByRef bFailed As Boolean) As CFGDSize
        ' The text from just after the parenthesis up to the closing one is split on spaces. Three
        ' numbers describe a box centred on the origin: size(16 16 36) gives X1..Z1 of -16, -16,
        ' -36 and X2..Z2 of 16, 16, 36. With more than three pieces, pieces 3 to 5 become the
        ' second corner as written. Four or five pieces, or any piece that is not a number, end in
        ' the Catch and report bFailed.
        line = line.Trim
        Dim index As Integer = line.ToLower.IndexOf("size(")
        If index > 0 Then
            line = line.Substring(index + 5)
            index = line.IndexOf(")"c)
            If index > 2 Then
                line = line.Substring(0, index)
                line = line.Replace(","c, ChrW(0))
                line = line.Trim
                Dim pieces() As String = line.Split(CChar(" "))
                Dim size As New CFGDSize
                Try
                    size.X1 = CInt(pieces(0))
                    size.Y1 = CInt(pieces(1))
                    size.Z1 = CInt(pieces(2))

                    If pieces.Length > 3 Then
                        size.X2 = CInt(pieces(3))
                        size.Y2 = CInt(pieces(4))
                        size.Z2 = CInt(pieces(5))
                    Else
                        'do symmetrical size
                        size.X2 = size.X1
                        size.Y2 = size.Y1
                        size.Z2 = size.Z1
                        size.X1 = -size.X1
                        size.Y1 = -size.Y1
                        size.Z1 = -size.Z1
                    End If
                Catch ex As Exception
                    bFailed = True
                    Return Nothing
                End Try

                bFailed = False
                Return size
            Else
                bFailed = True
                Return Nothing
            End If
        End If
        bFailed = False
        Return Nothing
    End Function

    '------------------------------------------------------------------------------------------------------------------------------------
    'specific routine to get the entity name from the entity line
    '------------------------------------------------------------------------------------------------------------------------------------
    Private Function f_GetName(ByVal line As String) As String
        ' For @PointClass size(-8 -8 -8, 8 8 8) = light : "Light", the text after the first equals
        ' sign trims to light : "Light", and the token before the first space is light. A name
        ' with no space after it is returned whole. In both cases ChrW(58) is trimmed from the
        ' ends.
        Dim index As Integer = line.IndexOf("=")
        If index < 1 Then Return ""
        line = line.Substring(index + 1)
        line = line.Trim()
        If line.IndexOf(" "c) = -1 Then
            Return line.Trim(ChrW(58))
        End If
        Return line.Substring(0, line.IndexOf(" "c)).Trim(ChrW(58))
    End Function

    '------------------------------------------------------------------------------------------------------------------------------------
    'specific routine to get the entity descriptionline
    '------------------------------------------------------------------------------------------------------------------------------------
    Private Function f_GetDescription(ByVal line As String) As String
        ' Takes the first quoted run after the first colon, so = light : "Light" gives Light. A
        ' quote directly after the colon sits at index 0 and fails the index < 1 test, so = light
        ' :"Light" gives an empty description, as does a header with no colon or an unclosed
        ' quote.
        Dim index As Integer = line.IndexOf(":")
        If index < 1 Then Return ""
        line = line.Substring(index + 1)
        index = line.IndexOf("""")
        If index < 1 Then Return ""
        line = line.Substring(index + 1)
        index = line.IndexOf("""")
        If index > 0 Then
            Return line.Substring(0, index)
        End If
        Return ""
    End Function

    '------------------------------------------------------------------------------------------------------------------------------------
    'brute-force line type parsing (unable to get regex class to work right )
    '------------------------------------------------------------------------------------------------------------------------------------
    Private Function f_LineType(ByVal sLine As String) As EFGDLineType

        ' A Nothing from ReadLine is the only way to get LineTypeEOF, and every read loop stops on
        ' it. The tests run in order on the trimmed, lower-cased line. Lines starting with a slash
        ' or backslash count as empty, a line starting with [ or ] counts as a bracket whatever
        ' follows, and a digit-led line counts as a choice or flag line even at the top level.
        If sLine Is Nothing Then Return EFGDLineType.LineTypeEOF

        Dim str As String = sLine.Trim.ToLower

        If str.Length = 0 Or str.StartsWith("/") Or str.StartsWith("\") Then
            Return EFGDLineType.LineTypeEmpty
        ElseIf str.StartsWith("@include") Then
            Return EFGDLineType.LineTypeIncludeFile
        ElseIf str.StartsWith("@solidclass") Then
            Return EFGDLineType.LineTypeSolidClass
        ElseIf str.StartsWith("@pointclass") Then
            Return EFGDLineType.LineTypePointClass
        ElseIf str.StartsWith("@baseclass") Then
            Return EFGDLineType.LineTypeBaseClass
        ElseIf str.StartsWith("@npcclass") Then
            Return EFGDLineType.LineTypeNPCClass
        ElseIf str.StartsWith("@filterclass") Then
            Return EFGDLineType.LineTypeFilterClass
        ElseIf str.StartsWith("[") Then
            Return EFGDLineType.LineTypeOpenBracket
        ElseIf str.StartsWith("]") Then
            Return EFGDLineType.LineTypeCloseBracket
        ElseIf str.IndexOfAny(m_digits) = 0 Then
            Return EFGDLineType.LineTypeChoiceOrFlag
        ElseIf str.StartsWith("""") Then
            Return EFGDLineType.LineTypeHelpText
        Else
            ' Field lines such as health(integer) : "Health" land here, which is why the class
            ' body loop treats this kind as a field declaration.
            Return EFGDLineType.LineTypeUnknown
        End If


    End Function


    ''' <summary>
    ''' Lists every non-base class held by g_FGDLibrary, not by this instance. Each class gets its
    ''' name and description, then one line per field name in sorted key order, then a blank line.
    ''' Inputs and outputs are not listed.
    ''' </summary>
    Public Sub DumpEntityClasses(ByRef rtb As System.Windows.Forms.RichTextBox)

        For Each fgdClass As CFGDEntity In g_FGDLibrary.m_EntityClasses.Values
            If fgdClass.m_classType = EFGDClassType.ClassTypeBase Then
                'do nothing for Base classes
            Else

                rtb.AppendText(fgdClass.m_className & " (" & fgdClass.m_description & ")" & Chr(13) & Chr(10))

                For Each field As CFGDEntityField In fgdClass.m_fields.Values
                    rtb.AppendText(field.m_name & Chr(13) & Chr(10))
                Next

                rtb.AppendText(Chr(13) & Chr(10))
            End If

        Next

    End Sub

    '---------------------------------------------------------------------------------------------------------------------------------------------------------
    'this sub gets the size box of a FGDEntity class; min and max keep what they hold when the class or its size is unknown
    '---------------------------------------------------------------------------------------------------------------------------------------------------------
    Public Sub GetSizeOfEntity(ByVal className As String, ByRef min As Microsoft.DirectX.Vector3, ByRef max As Microsoft.DirectX.Vector3)

        ' With a symmetric size(16 16 36), f_GetSize stored -16, -16, -36 and 16, 16, 36, and
        ' those values become min and max here.
        If m_EntityClasses.ContainsKey(className) Then
            Dim size As CFGDSize = m_EntityClasses(className).m_size
            If size IsNot Nothing Then
                min = New Microsoft.DirectX.Vector3(size.X1, size.Y1, size.Z1)
                max = New Microsoft.DirectX.Vector3(size.X2, size.Y2, size.Z2)
            End If
        End If

    End Sub

    '---------------------------------------------------------------------------------------------------------------------------------------------------------
    'this function gets the string name of a model representing a FGDEntity class (i.e. "light", "monster_allied_grunt")
    '---------------------------------------------------------------------------------------------------------------------------------------------------------
    Public Function GetModelName(ByVal entClassName As String) As String

        'return the specified model
        If g_FGDLibrary.m_EntityClasses.ContainsKey(entClassName) Then
            ' Reads g_FGDLibrary rather than this instance. Classes parsed by f_ParseFGD always
            ' have m_studioModel set, to an empty string when the header had no studio( tag, so
            ' the lower-cased result is empty in that case.
            Return g_FGDLibrary.m_EntityClasses(entClassName).m_studioModel.ToLower
        Else

            'not found
            Return ""

        End If

    End Function

    '---------------------------------------------------------------------------------------------------------------------------------------------------------
    'this function gets the string name of an icon sprite representing a FGDEntity class
    '---------------------------------------------------------------------------------------------------------------------------------------------------------
    Public Function GetIconSpriteName(ByVal entClassName As String) As String

        'return the specified icon sprite name
        If g_FGDLibrary.m_EntityClasses.ContainsKey(entClassName) Then
            Dim fgdClass As CFGDEntity = g_FGDLibrary.m_EntityClasses(entClassName)
            ' m_iconSprite is Nothing when the header had no iconsprite( tag. VB treats Nothing as
            ' equal to an empty string in this comparison, so that case also falls through to the
            ' empty return.
            If fgdClass.m_iconSprite <> "" Then
                Return fgdClass.m_iconSprite.ToLower
            End If
        End If

        'calling code needs to known how to handle a blank string as an abnormal return value
        'not found
        Return ""

    End Function

End Class
