Namespace Fenmetia.Insight.Configuration
''' <summary>
''' Chooses which double-quote characters the AllIndexesOf overloads treat as opening or closing
''' quoted text. Matches inside that text are then dropped.
''' </summary>
Public Enum StringSearchOption

    ''' <summary>
    ''' Don't exclude any text from the search.
    ''' </summary>
    IncludeAllText = 0

    ''' <summary>
    ''' Ignore matches that occur within quoted text.
    ''' </summary>
    ''' <remarks>Incorrectly identifies pairs of quotes within an odd number of unescaped doubles ->	ab"cd"e"fg"hi as intratext quotes</remarks>
    IgnoreQuotedText = 1

    ''' <summary>
    ''' Ignore matches that occur within quoted text, where quoted text occurs between pairs of unescaped quotes.
    ''' </summary>
    ''' <remarks>Incorrectly ignores pairs of quotes within an odd number of unescaped doubles ->	ab"cd"e"fg"hi as intratext quotes</remarks>
    IgnoreTextInDoubledQuotes = 2

    ''' <summary>
    ''' Quote-aware search that never toggles on a quote, so no match is dropped (010's AllIndexesOf).
    ''' </summary>
    CaseSensitive = 3

    ' The names other files use for the same options.
    AllText = IncludeAllText
    doSearchThroughStrings = IncludeAllText
    findAllQuotesAreClosing = IgnoreQuotedText
    doubleQuoteIsEscapeCharacter = IgnoreTextInDoubledQuotes
    No = IncludeAllText
    BothQuotes = IgnoreQuotedText
    RespectQuotes = IgnoreQuotedText
    BothWithNestedLiterals = IgnoreTextInDoubledQuotes

    ''' <summary>
    ''' Like CaseSensitive, a quote-aware search that never toggles; the comparison ignores case.
    ''' </summary>
    IgnoreCase = 4
    CaseInsensitive = IgnoreCase

End Enum
End Namespace
