Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Parsen und verarbeiten von Tags innerhalb des kommentars einer Spalte einer Datenbankdatei
''' </summary>
Public Class CommentTagParser
    ''' <summary>
    ''' A key or value may span at most one line break, because the dot does not match a newline. A
    ''' key ends at the first "&gt;" or "=", and "=" starts the value. Example: "Kunde
    ''' &lt;caption=Name&gt; &lt;nosearch&gt;" yields CAPTION="Name", NOSEARCH="" and the text
    ''' "Kunde".
    ''' </summary>
    Private Const searchPattern As String = "<(?<Key>.*?|.*?\n.*?)(>|\n>|=(?<Value>.*?|.*?\n.*?)>)"
    ''' <summary>
    ''' Die Tags, welche, durch Komma getrennt, keinen Wert benötigen.
    ''' </summary>
    ''' <remarks>
    ''' <list type="bullet">
    ''' <item><term>nosearch</term><description>Durch diesn Tag wird die Spalte bei Suchkriterien nicht berücksichtig.</description></item>
    ''' <item><term>nofilter</term><description>Die Spalte wird nicht im Filter angezeigt.</description></item>
    ''' </list>
    ''' </remarks>
    Private Shared ReadOnly noValueTags As String() = {"nosearch", "nofilter", "rtf"}
    ''' <summary>
    ''' Keys are stored in upper case, and every lookup upper-cases the name first, so tag names are
    ''' case-insensitive.
    ''' </summary>
    Private ReadOnly dict As New Dictionary(Of String, String)

#Region "Fields"
    Private _fullText As String = ""
    Private _textOnly As String = ""
    Private _LineBreakAfterText As Boolean
    Private _tagsBeforeText As Boolean = False
    Private _ExcludeTags As String()
#End Region

#Region "Properties"
    Public ReadOnly Property FullText As String
        Get
            Return _fullText
        End Get
    End Property
    ''' <summary>
    ''' Changing the text keeps the tags and rebuilds FullText.
    ''' </summary>
    Public Property TextOnly As String
        Get
            Return _textOnly
        End Get
        Set(value As String)
            If _textOnly <> value Then
                _textOnly = value
                RefreshFullText()
            End If
        End Set
    End Property

    Public Property LineBreakAfterText As Boolean
        Get
            Return _LineBreakAfterText
        End Get
        Set(value As Boolean)
            If _LineBreakAfterText <> value Then
                _LineBreakAfterText = value
                RefreshFullText()
            End If
        End Set
    End Property

    Public Property TagsBeforeText As Boolean
        Get
            Return _tagsBeforeText
        End Get
        Set(value As Boolean)
            If _tagsBeforeText <> value Then
                _tagsBeforeText = value
                RefreshFullText()
            End If
        End Set
    End Property

    Public Property ExcludeTags As String()
        Get
            Return _ExcludeTags
        End Get
        Set(value As String())
            ' Object.Equals compares array references, so changing entries of the current array in
            ' place does not rebuild FullText. A new array must be assigned.
            If Not Object.Equals(_ExcludeTags, value) Then
                _ExcludeTags = value
                RefreshFullText()
            End If

        End Set
    End Property

    ''' <summary>
    ''' Excluded tags still count here. Exclusion only hides them from FullText, and GetTag and
    ''' ExistsTag still find them.
    ''' </summary>
    Public ReadOnly Property HasTags As Boolean
        Get
            If dict Is Nothing Then Return False
            Return dict.Count > 0
        End Get
    End Property
#End Region

#Region "constructor"
    Public Sub New()
        _LineBreakAfterText = False
    End Sub
    ''' <summary>
    ''' Parses with tags after the text and no exclusions. Setting TagsBeforeText or ExcludeTags
    ''' later rebuilds FullText.
    ''' </summary>
    Public Sub New(text As String)
        _fullText = text
        _LineBreakAfterText = False
        FindTags(_fullText)
    End Sub
    Public Sub New(text As String, lineBreakAfterText As Boolean)
        _fullText = text
        _LineBreakAfterText = lineBreakAfterText
        FindTags(_fullText)
    End Sub
#End Region

#Region "methods"
    Public Sub FindTags(text As String)
        ' All state is reset first, so blank input leaves no tags and an empty FullText and
        ' TextOnly.
        dict.Clear()
        _fullText = ""
        _textOnly = ""

        If String.IsNullOrWhiteSpace(text) Then Return

        Try
            Dim matchColl = Regex.Matches(text, searchPattern)

            If matchColl.Count > 0 Then
                Dim key As String
                Dim val As String
                For Each mMatch As Match In matchColl
                    key = ""
                    val = ""
                    ' .NET numbers unnamed groups before named ones. Group 1 is the terminator,
                    ' group 2 is Key and group 3 is Value, and a tag without "=" gives an empty
                    ' value.
                    If mMatch.Groups.Count >= 3 Then
                        key = mMatch.Groups(2).Value.Trim().ToUpperInvariant()
                    End If
                    If mMatch.Groups.Count >= 4 Then
                        val = mMatch.Groups(3).Value.Trim()
                    End If
                    ' A value of "..." is read as empty.
                    If String.Equals(val, "...", StringComparison.InvariantCultureIgnoreCase) Then val = ""
                    ' This is a single pass: four spaces become two, and three spaces also become
                    ' two.
                    val = val.Replace("  ", " ")
                    ' Matches with an empty key, or a key that is only an angle bracket, are
                    ' dropped. A repeated key keeps its last value.
                    If String.IsNullOrWhiteSpace(key) OrElse key = "<" OrElse key = ">" Then Continue For
                    If dict.ContainsKey(key) Then
                        dict(key) = val
                    Else
                        dict.Add(key, val)
                    End If
                Next

                ' Every match is removed from the text, including the dropped ones.
                _textOnly = Regex.Replace(text, searchPattern, "").Trim()
            Else
                _textOnly = text.Trim()
            End If
            _textOnly = _textOnly.Replace("  ", " ")
            ' Stray angle brackets are removed from the text so it does not parse as a tag when
            ' FullText is read back.
            _textOnly = _textOnly.Replace("<", "")
            _textOnly = _textOnly.Replace(">", "")

            ' FullText is rebuilt rather than kept as given: keys come out in lower case and
            ' values trimmed. Example: "<Caption = Kunde >" is written back as "<caption=Kunde>".
            RefreshFullText()
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' tagName must not be Nothing. The lookup ignores letter case.
    ''' </summary>
    Public Function ExistsTag(tagName As String) As Boolean
        If dict.ContainsKey(tagName.ToUpperInvariant()) Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function GetTag(tagName As String) As String
        If dict.ContainsKey(tagName.ToUpperInvariant()) Then
            Return dict(tagName.ToUpperInvariant())
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Adds or overwrites. For a no-value tag the value is stored but never written into FullText.
    ''' </summary>
    Public Sub SetTag(tagName As String, value As String)
        If dict.ContainsKey(tagName.ToUpperInvariant()) Then
            dict(tagName.ToUpperInvariant()) = value
        Else
            dict.Add(tagName.ToUpperInvariant(), value)
        End If
        RefreshFullText()
    End Sub

    ''' <summary>
    ''' Removing an absent tag is not an error, and FullText is rebuilt either way.
    ''' </summary>
    Public Sub RemoveTag(tagName As String)
        If dict.ContainsKey(tagName.ToUpperInvariant()) Then
            dict.Remove(tagName.ToUpperInvariant())
        End If
        RefreshFullText()
    End Sub

    ''' <summary>
    ''' With tags after the text the layout is "Kunde &lt;caption=Name&gt; &lt;nosearch&gt;", or
    ''' "Kunde", a line break and then the tags when LineBreakAfterText is set. With TagsBeforeText
    ''' the tags come first, and the text follows after a space or a line break.
    ''' </summary>
    Private Sub RefreshFullText()
        ' Without tags FullText is just the text, with no separator.
        If dict Is Nothing OrElse dict.Count = 0 Then
            _fullText = _textOnly
            Return
        End If

        Dim sb As New StringBuilder
        If Not TagsBeforeText AndAlso Not String.IsNullOrWhiteSpace(_textOnly) Then
            sb.Append(_textOnly)
            If LineBreakAfterText AndAlso dict.Count > 0 Then sb.AppendLine()
        End If
        Dim isFirst As Boolean = True
        ' After a line break the first tag needs no leading space. Otherwise every tag that
        ' follows existing content gets one.
        If Not LineBreakAfterText Then isFirst = False
        For Each tag As KeyValuePair(Of String, String) In dict
            If Not Me.TagIsNotExcluded(tag.Key) Then Continue For
            If sb.Length > 0 AndAlso Not isFirst Then sb.Append(" ")
            sb.Append(CreateTag(tag))
            isFirst = False
        Next

        If TagsBeforeText AndAlso Not String.IsNullOrWhiteSpace(_textOnly) Then
            If sb.Length > 0 Then
                If LineBreakAfterText Then
                    sb.AppendLine()
                Else
                    sb.Append(" ")
                End If
            End If
            sb.Append(_textOnly)
        End If
        _fullText = sb.ToString()
    End Sub

    ''' <summary>
    ''' Case-insensitive match against ExcludeTags. A Nothing list excludes nothing.
    ''' </summary>
    Private Function TagIsNotExcluded(tag As String) As Boolean
        If ExcludeTags Is Nothing Then Return True
        Return ExcludeTags.Where(Function(itm) String.Equals(itm, tag, StringComparison.InvariantCultureIgnoreCase)).Count() = 0
    End Function

    Private Shared Function CreateTag(tag As KeyValuePair(Of String, String)) As String
        Dim sb As New StringBuilder()
        sb.Append("<")
        sb.Append(tag.Key.ToLowerInvariant())
        ' Only the value is dropped for no-value tags, so "<nosearch=x>" is written back as
        ' "<nosearch>".
        If Not IsNoValueTag(tag.Key) Then
            sb.Append("=")
            sb.Append(tag.Value)
        End If
        sb.Append(">")
        Return sb.ToString()
    End Function
    Private Shared Function IsNoValueTag(name As String) As Boolean
        For Each tagName In noValueTags
            If String.Equals(tagName, name, StringComparison.InvariantCultureIgnoreCase) Then Return True
        Next
        Return False
    End Function

#End Region

End Class

''' <summary>
''' Eine Anzahl von Erweiterungsmethoden, damit Eigenschaften häufig vorkommender Tags im Intellisense erscheinen und Konstanten für Tag-Key-Namen entfallen können.
''' </summary>
Public Module CommentTagParserExtensions

    ''' <summary>
    '''    <caption=...> "Eine kurze Beschreibung der Tabelle oder Spalte. Z.B. <caption=Kommentar für die Tabelle.>"
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetCaption(commentTagParser As CommentTagParser) As String
        ' A Nothing parser and a missing tag both yield an empty string.
        If commentTagParser Is Nothing Then Return String.Empty
        Return commentTagParser.GetTag("Caption")
    End Function

    ''' <summary>
    '''    <caption=...> "Eine kurze Beschreibung der Tabelle oder Spalte. Z.B. <caption=Kommentar für die Tabelle.>"
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Sub SetCaption(commentTagParser As CommentTagParser, value As String)
        If commentTagParser Is Nothing Then Return
        commentTagParser.SetTag("Caption", value)
    End Sub

    ''' <summary>
    ''' Die Id in der Tabelle DBDataFields der Datenbankdatei ProgDBDef Die Spalte gehört zur Tabelle die in der Tabelle DBDataTables einen Eintrag hat.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetDbdfId(commentTagParser As CommentTagParser) As Integer
        If commentTagParser Is Nothing Then Return 0
        Dim result As Integer = 0
        ' The result is 0 when the tag is missing or is not a number.
        Integer.TryParse(commentTagParser.GetTag("DbdfId"), result)
        Return result
    End Function

    ''' <summary>
    ''' Die Id in der Tabelle DBDataFields der Datenbankdatei ProgDBDef Die Spalte gehört zur Tabelle die in der Tabelle DBDataTables einen Eintrag hat.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Sub SetDbdfId(commentTagParser As CommentTagParser, value As Integer)
        If commentTagParser Is Nothing Then Return
        commentTagParser.SetTag("DbdfId", value.ToString())
    End Sub

    ''' <summary>
    '''    <grid=1> "Wird in grid zur Eingabe angeboten, sofern die Spalte sonst nicht primaryKey oder foreignKey ist."
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetGridEditable(commentTagParser As CommentTagParser) As Boolean
        If commentTagParser Is Nothing Then Return False
        Dim result As Integer
        ' Only a value parsing to 1 counts, so "01" reads as true and "yes" as false.
        If Integer.TryParse(commentTagParser.GetTag("Grid"), result) Then
            If result = 1 Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    '''    <grid=1> "Wird in grid zur Eingabe angeboten, sofern die Spalte sonst nicht primaryKey oder foreignKey ist."
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Sub SetGridEditable(commentTagParser As CommentTagParser, value As Boolean)
        If commentTagParser Is Nothing Then Return
        If value Then
            commentTagParser.SetTag("Grid", "1")
        Else
            ' False is stored as "<grid=0>" rather than by removing the tag.
            commentTagParser.SetTag("Grid", "0")
        End If
    End Sub

    ''' <summary>
    '''    <TableUse="edit"> "Gibt an zu welchem Zweck die Tabelle verwendet wird. Mögliche Werte: edit, config, codetable, summary"
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetTableUse(commentTagParser As CommentTagParser) As TableUse
        If commentTagParser Is Nothing Then Return TableUse.Edit
        Dim result As TableUse = TableUse.Edit
        System.Enum.TryParse(commentTagParser.GetTag("TableUse"), True, result)

        Return result
    End Function

    ''' <summary>
    '''    <TableUse="edit"> "Gibt an zu welchem Zweck die Tabelle verwendet wird. Mögliche Werte: edit, config, codetable, summary"
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Sub SetTableUse(commentTagParser As CommentTagParser, value As TableUse)
        If commentTagParser Is Nothing Then Return
        commentTagParser.SetTag("TableUse", value.ToString())
    End Sub

    ''' <summary>
    ''' Hinweistext der angezeigt werden soll, wenn der Mauszeiger über dem Edit-Control steht. 
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetPrompt(commentTagParser As CommentTagParser) As String
        If commentTagParser Is Nothing Then Return String.Empty
        Return commentTagParser.GetTag("Prompt")
    End Function

    ''' <summary>
    ''' Hinweistext der angezeigt werden soll, wenn der Mauszeiger über dem Edit-Control steht. 
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Sub SetPrompt(commentTagParser As CommentTagParser, value As String)
        If commentTagParser Is Nothing Then Return
        commentTagParser.SetTag("Prompt", value)
    End Sub

    ''' <summary>
    '''    <FieldUse="edit"> "Gibt an zu welchem Zweck die Spalte verwendet wird. Mögliche Werte: edit, config, summary, internal"
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetFieldUse(commentTagParser As CommentTagParser) As FieldUse
        If commentTagParser Is Nothing Then Return FieldUse.Edit
        Dim result As FieldUse = FieldUse.Edit
        System.Enum.TryParse(commentTagParser.GetTag("FieldUse"), True, result)

        Return result
    End Function
    ''' <summary>
    '''    <FieldUse="edit"> "Gibt an zu welchem Zweck die Spalte verwendet wird. Mögliche Werte: edit, config, summary, internal"
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Sub SetFieldUse(commentTagParser As CommentTagParser, value As FieldUse)
        If commentTagParser Is Nothing Then Return
        commentTagParser.SetTag("FieldUse", value.ToString())
    End Sub

    ''' <summary>
    '''      <sort=10> "Sort-Reihenfolge der Spalten"
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetSort(commentTagParser As CommentTagParser) As Integer
        If commentTagParser Is Nothing Then Return 0
        Dim result As Integer = 0
        Integer.TryParse(commentTagParser.GetTag("Sort"), result)
        Return result
    End Function
    ''' <summary>
    '''      <sort=10> "Sort-Reihenfolge der Spalten"
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Sub SetSort(commentTagParser As CommentTagParser, value As Integer)
        If commentTagParser Is Nothing Then Return
        commentTagParser.SetTag("Sort", value.ToString())
    End Sub

    ''' <summary>
    '''   <nosearch> Die Spalte wird bei Suchkriterien nicht bereücksichtigt
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetNoSearch(commentTagParser As CommentTagParser) As Boolean
        If commentTagParser Is Nothing Then Return False
        ' Presence alone counts, so "<nosearch=0>" still reads as true.
        If commentTagParser.ExistsTag("nosearch") Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    '''   <nosearch> Die Spalte wird bei Suchkriterien nicht bereücksichtigt
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Sub SetNoSearch(commentTagParser As CommentTagParser, value As Boolean)
        If commentTagParser Is Nothing Then Return
        If value Then
            ' The empty value is never written out, because nosearch is a no-value tag.
            commentTagParser.SetTag("nosearch", "")
        Else
            ' False removes the tag, since presence alone means true.
            commentTagParser.RemoveTag("nosearch")
        End If
    End Sub

    ''' <summary>
    '''         <nofilter> Die Spalte wird nicht zu den Filterkriterien hinzugefügt.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetNoFilter(commentTagParser As CommentTagParser) As Boolean
        If commentTagParser Is Nothing Then Return False
        If commentTagParser.ExistsTag("nofilter") Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    '''         <nofilter> Die Spalte wird nicht zu den Filterkriterien hinzugefügt.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Sub SetNoFilter(commentTagParser As CommentTagParser, value As Boolean)
        If commentTagParser Is Nothing Then Return
        If value Then
            ' The tag is written without a value, because nofilter is a no-value tag.
            commentTagParser.SetTag("nofilter", "")
        Else
            commentTagParser.RemoveTag("nofilter")
        End If
    End Sub

    ''' <summary>
    '''         <rtf> Gibt an, dass es sich um einen Rtf-formatierten Text handelt.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetIsRtfText(commentTagParser As CommentTagParser) As Boolean
        If commentTagParser Is Nothing Then Return False
        If commentTagParser.ExistsTag("rtf") Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    '''         <rtf> Gibt an, dass es sich um einen Rtf-formatierten Text handelt.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Sub SetIsRtfText(commentTagParser As CommentTagParser, value As Boolean)
        If commentTagParser Is Nothing Then Return
        If value Then
            ' The tag is written without a value, because rtf is a no-value tag.
            commentTagParser.SetTag("rtf", "")
        Else
            commentTagParser.RemoveTag("rtf")
        End If
    End Sub
    ''' <summary>
    '''         <format="..."> Kann bei einer Spalte vom Typ datetime angegeben werden, um das Datumsformat zu überschreiben. 
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetFormat(commentTagParser As CommentTagParser) As String
        If commentTagParser Is Nothing Then Return String.Empty
        Return commentTagParser.GetTag("format")
    End Function
    ''' <summary>
    '''         <format="..."> Kann bei einer Spalte vom Typ datetime angegeben werden, um das Datumsformat zu überschreiben. 
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Sub SetFormat(commentTagParser As CommentTagParser, value As String)
        If commentTagParser Is Nothing Then Return
        commentTagParser.SetTag("format", value)
    End Sub

End Module
