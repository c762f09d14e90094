' Shared text helpers. They fold accented characters to plain letters for searching and sorting,
' turn a search box query into terms, group boundaries and field codes, and build localised count
' phrases. They also split and join semicolon lists, decode HTML entities and Unicode escapes, and
' pick the encoding of raw text bytes. The static constructor fills the lookup tables once: the
' entity map, the count texts and the fold map. No method writes to them afterwards. The folding
' and sort helpers reuse per-thread StringBuilders, the list splitters share one buffer under a
' lock, and ParseSearchQuery ends by folding every term it returns.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports MusicBee.Media

Friend NotInheritable Class TextUtilities

#Region "Private Fields"
    ''' <summary>
    ''' These four arrays are indexed by CInt of a CountKind, so the slots 0 to 14 must line up with
    ''' the CountKind values. Each slot holds the zero, one and many texts plus the base key that
    ''' FormatCount extends for plural variants.
    ''' </summary>
    Private Shared ReadOnly noneTexts(14) As String
    Private Shared ReadOnly oneTexts(14) As String
    Private Shared ReadOnly manyTexts(14) As String
    Private Shared ReadOnly pluralKeys(14) As String

    ''' <summary>
    ''' Maps each listed character to its plain form, mostly a lowercase Latin or Greek letter, an
    ''' apostrophe or a hyphen. Every fold is one character for one character, so folded strings
    ''' keep the length and indexes of the original.
    ''' </summary>
    Private Shared ReadOnly foldMap As New Dictionary(Of Char, Char)(521)

    ''' <summary>
    ''' One row per power of ten (ones, tens, hundreds, thousands) and one column per digit. The
    ''' thousands row stops at 3, which is why ToRoman rejects numbers above 3999.
    ''' </summary>
    Private Shared ReadOnly romanDigits As String()() =
        {
            New String() {"", "I", "II", "III", "IV", "V", "VI", "VII", "VIII", "IX"},
            New String() {"", "X", "XX", "XXX", "XL", "L", "LX", "LXX", "LXXX", "XC"},
            New String() {"", "C", "CC", "CCC", "CD", "D", "DC", "DCC", "DCCC", "CM"},
            New String() {"", "M", "MM", "MMM"}
        }

    ''' <summary>
    ''' Keys are whole entity spans including the leading "&amp;" and trailing ";", compared
    ''' ordinally, so "&amp;Agrave;" and "&amp;agrave;" are different entries.
    ''' </summary>
    Private Shared ReadOnly htmlEntities As New Dictionary(Of String, Char)(131, StringComparer.Ordinal)

    ''' <summary>
    ''' Scratch array shared by SplitList and ContainsItem. It is only touched inside SyncLock
    ''' splitBuffer and is cleared after each use so it keeps no references. Its 256 slots cap how
    ''' many list items one split can return.
    ''' </summary>
    Private Shared ReadOnly splitBuffer(255) As String

    ''' <summary>
    ''' Captured once when the type is initialised, so a later change to the current culture is not
    ''' seen by GetIndexKey.
    ''' </summary>
    Private Shared ReadOnly sortCompareInfo As CompareInfo = CultureInfo.CurrentCulture.CompareInfo

    ''' <summary>
    ''' Created lazily per thread, because a ThreadStatic field initialiser would only run on the
    ''' first thread. foldBuilder is shared by FoldInPlace, IndexOfFolded and StartsWithFolded, so
    ''' none of them may call another while its builder content is still needed.
    ''' </summary>
    <ThreadStatic> Private Shared foldBuilder As StringBuilder
    <ThreadStatic> Private Shared sortBuilder As StringBuilder

    ''' <summary>
    ''' Most entries carry a leading space or "(", so a word that merely contains "ft" or "x" is not
    ''' cut. String.Split compares these ordinally, so only the casings listed here match.
    ''' </summary>
    Private Shared ReadOnly featuringSeparators As String() = {" ft ", " ft. ", " f. ", "(ft ", "(ft. ", "(f. ", " f/", " feat ", " feat. ", " Feat ", " Feat. ", "(feat ", "(feat. ", " featuring ", " Featuring ", " v. ", " vs ", " vs. ", " x ", "(with ", ";", "\"}

    ''' <summary>
    ''' Runs once before first use. AddFoldings uses Dictionary.Add, so any character listed twice
    ''' across the fold lists throws here and the whole type fails to initialise.
    ''' </summary>
    Shared Sub New()
        Dim isEntity As Boolean = False
        Dim entityPairs As String() = {"'", "&apos;", """", "&quot;", ">", "&gt;", "<", "&lt;", "&", "&amp;", "«", "&laquo;", "»", "&raquo;", " ", "&nbsp;", "·", "&middot;",
            "À", "&Agrave;", "Á", "&Aacute;", "Â", "&Acirc;", "Ã", "&Atilde;", "Ä", "&Auml;", "Å", "&Aring;", "Æ", "&AElig;", "Ç", "&Ccedil;",
            "È", "&Egrave;", "É", "&Eacute;", "Ê", "&Ecirc;", "Ë", "&Euml;", "Ì", "&Igrave;", "Í", "&Iacute;", "Î", "&Icirc;", "Ï", "&Iuml;",
            "Ð", "&ETH;", "Ñ", "&Ntilde;", "Ò", "&Ograve;", "Ó", "&Oacute;", "Ô", "&Ocirc;", "Õ", "&Otilde;", "Ö", "&Ouml;", "Ø", "&Oslash;",
            "Ù", "&Ugrave;", "Ú", "&Uacute;", "Û", "&Ucirc;", "Ü", "&Uuml;", "Ý", "&Yacute;", "Þ", "&THORN;", "ß", "&szlig;",
            "à", "&agrave;", "á", "&aacute;", "â", "&acirc;", "ã", "&atilde;", "ä", "&auml;", "å", "&aring;", "æ", "&aelig;", "ç", "&ccedil;",
            "è", "&egrave;", "é", "&eacute;", "ê", "&ecirc;", "ë", "&euml;", "ì", "&igrave;", "í", "&iacute;", "î", "&icirc;", "ï", "&iuml;",
            "ð", "&eth;", "ñ", "&ntilde;", "ò", "&ograve;", "ó", "&oacute;", "ô", "&ocirc;", "õ", "&otilde;", "ö", "&ouml;", "ø", "&oslash;",
            "ù", "&ugrave;", "ú", "&uacute;", "û", "&ucirc;", "ü", "&uuml;", "ý", "&yacute;", "þ", "&thorn;", "ÿ", "&yuml;",
            "-", "&#8211;", "-", "&#8212;", "'", "&#x27;", "'", "&#8217;", """", "&#x22;", """", "&#8220;", """", "&#8221;"}
        Dim item As String
        Dim character As Char
        Dim index As Integer
        ' The array alternates character, entity. isEntity flips on every item: even items set
        ' character, odd items add the entity text mapped to the character read just before it. An
        ' odd-length array would leave the last character unused.
        For index = 0 To entityPairs.Length - 1
            item = entityPairs(index)
            If isEntity Then
                htmlEntities.Add(item, character)
            Else
                character = item(0)
            End If
            isEntity = Not isEntity
        Next

        ' Each key is paired with English text with a "{0}" placeholder for the count. pluralKeys
        ' keeps only the base key, and FormatCount appends "9:059", "9:1" or "9:24" to it for the
        ' plural variants.
        noneTexts(0) = Localiser.GetText("Main.msg.Files0", "No files")
        oneTexts(0) = Localiser.GetText("Main.msg.Files1", "1 file")
        manyTexts(0) = Localiser.GetText("Main.msg.Files9", "{0} files")
        pluralKeys(0) = "Main.msg.Files"
        noneTexts(1) = Localiser.GetText("Main.msg.SelFiles0", "No selected files")
        oneTexts(1) = Localiser.GetText("Main.msg.SelFiles1", "1 selected file")
        manyTexts(1) = Localiser.GetText("Main.msg.SelFiles9", "{0} selected files")
        pluralKeys(1) = "Main.msg.SelFiles"
        noneTexts(2) = Localiser.GetText("Main.msg.DupFiles0", "No duplicate files")
        oneTexts(2) = Localiser.GetText("Main.msg.DupFiles1", "1 duplicate file")
        manyTexts(2) = Localiser.GetText("Main.msg.DupFiles9", "{0} duplicate files")
        pluralKeys(2) = "Main.msg.DupFiles"
        noneTexts(3) = Localiser.GetText("Main.msg.NewFiles0", "No new files")
        oneTexts(3) = Localiser.GetText("Main.msg.NewFiles1", "1 new file")
        manyTexts(3) = Localiser.GetText("Main.msg.NewFiles9", "{0} new files")
        pluralKeys(3) = "Main.msg.NewFiles"
        noneTexts(4) = Localiser.GetText("Main.msg.Items0", "No items")
        oneTexts(4) = Localiser.GetText("Main.msg.Items1", "1 item")
        manyTexts(4) = Localiser.GetText("Main.msg.Items9", "{0} items")
        pluralKeys(4) = "Main.msg.Items"
        noneTexts(5) = Localiser.GetText("Main.msg.Albums0", "No albums")
        oneTexts(5) = Localiser.GetText("Main.msg.Albums1", "1 album")
        manyTexts(5) = Localiser.GetText("Main.msg.Albums9", "{0} albums")
        pluralKeys(5) = "Main.msg.Albums"
        noneTexts(6) = Localiser.GetText("Main.msg.AlbumCov0", "No album covers updated")
        oneTexts(6) = Localiser.GetText("Main.msg.AlbumCov1", "1 album cover updated")
        manyTexts(6) = Localiser.GetText("Main.msg.AlbumsCov9", "{0} album covers updated")
        pluralKeys(6) = "Main.msg.AlbumCov"
        noneTexts(7) = Localiser.GetText("Main.msg.Tracks0", "No tracks")
        oneTexts(7) = Localiser.GetText("Main.msg.Tracks1", "1 track")
        manyTexts(7) = Localiser.GetText("Main.msg.Tracks9", "{0} tracks")
        pluralKeys(7) = "Main.msg.Tracks"
        noneTexts(8) = Localiser.GetText("Main.msg.Plays0", "No plays")
        oneTexts(8) = Localiser.GetText("Main.msg.Plays1", "1 play")
        manyTexts(8) = Localiser.GetText("Main.msg.Plays9", "{0} plays")
        pluralKeys(8) = "Main.msg.Plays"
        noneTexts(9) = Localiser.GetText("Main.msg.Subs0", "No subscriptions")
        oneTexts(9) = Localiser.GetText("Main.msg.Subs1", "1 subscription")
        manyTexts(9) = Localiser.GetText("Main.msg.Subs9", "{0} subscriptions")
        pluralKeys(9) = "Main.msg.Subs"
        noneTexts(10) = Localiser.GetText("Main.msg.Artists0", "No artists")
        oneTexts(10) = Localiser.GetText("Main.msg.Artists1", "1 artist")
        manyTexts(10) = Localiser.GetText("Main.msg.Artists9", "{0} artists")
        pluralKeys(10) = "Main.msg.Artists"
        noneTexts(11) = Localiser.GetText("Main.msg.ArtistsUpd0", "No artists updated")
        oneTexts(11) = Localiser.GetText("Main.msg.ArtistsUpd1", "1 artist updated")
        manyTexts(11) = Localiser.GetText("Main.msg.ArtistsUpd9", "{0} artists updated")
        pluralKeys(11) = "Main.msg.ArtistsUpd"
        noneTexts(12) = Localiser.GetText("Main.msg.Genres0", "No genres")
        oneTexts(12) = Localiser.GetText("Main.msg.Genres1", "1 genre")
        manyTexts(12) = Localiser.GetText("Main.msg.Genres9", "{0} genres")
        pluralKeys(12) = "Main.msg.Genres"
        noneTexts(13) = Localiser.GetText("Main.msg.Years0", "No years")
        oneTexts(13) = Localiser.GetText("Main.msg.Years1", "1 year")
        manyTexts(13) = Localiser.GetText("Main.msg.Years9", "{0} years")
        pluralKeys(13) = "Main.msg.Years"
        noneTexts(14) = Localiser.GetText("Main.msg.MoreFiles0", "No more files")
        oneTexts(14) = Localiser.GetText("Main.msg.MoreFiles1", "1 more file")
        manyTexts(14) = Localiser.GetText("Main.msg.MoreFiles9", "{0} more files")
        pluralKeys(14) = "Main.msg.MoreFiles"

        ' build dictionary of accented char -> plain lower case char
        AddFoldings("a"c, New Char() {"A"c, "Á"c, "á"c, "À"c, "à"c, "Ă"c, "ă"c, "Ắ"c, "ắ"c, "Ằ"c, "ằ"c, "Ẵ"c, "ẵ"c, "Ẳ"c, "ẳ"c, "Â"c, "â"c, "Ấ"c, "ấ"c, "Ầ"c, "ầ"c, "Ẫ"c, "ẫ"c, "Ẩ"c, "ẩ"c,
                                     "Å"c, "å"c, "Ǻ"c, "ǻ"c, "Ä"c, "ä"c, "Ã"c, "ã"c, "Ą"c, "ą"c, "Ā"c, "ā"c, "Ả"c, "ả"c, "Ạ"c, "ạ"c, "Ặ"c, "ặ"c, "Ậ"c, "ậ"c, "Ḁ"c, "ḁ"c})
        AddFoldings("b"c, New Char() {"B"c, "Ḃ"c, "ḃ"c, "Ḅ"c, "ḅ"c, "Ḇ"c, "ḇ"c})
        AddFoldings("c"c, New Char() {"C"c, "Ć"c, "ć"c, "Ĉ"c, "ĉ"c, "Č"c, "č"c, "Ċ"c, "ċ"c, "Ç"c, "ç"c, "Ḉ"c, "ḉ"c})
        AddFoldings("d"c, New Char() {"D"c, "Ď"c, "ď"c, "Ḋ"c, "ḋ"c, "Ḑ"c, "ḑ"c, "Ḍ"c, "ḍ"c, "Ḓ"c, "ḓ"c, "Ḏ"c, "ḏ"c, "Đ"c, "đ"c})
        AddFoldings("e"c, New Char() {"E"c, "É"c, "é"c, "È"c, "è"c, "Ĕ"c, "ĕ"c, "Ê"c, "ê"c, "Ế"c, "ế"c, "Ề"c, "ề"c, "Ễ"c, "ễ"c, "Ể"c, "ể"c, "Ě"c, "ě"c, "Ë"c, "ë"c, "Ẽ"c, "ẽ"c,
                                     "Ė"c, "ė"c, "Ȩ"c, "ȩ"c, "Ḝ"c, "ḝ"c, "Ę"c, "ę"c, "Ē"c, "ē"c, "Ḗ"c, "ḗ"c, "Ḕ"c, "ḕ"c, "Ẻ"c, "ẻ"c, "Ệ"c, "ệ"c, "Ḙ"c, "ḙ"c, "Ḛ"c, "ḛ"c})
        AddFoldings("f"c, New Char() {"F"c, "Ḟ"c, "ḟ"c})
        AddFoldings("g"c, New Char() {"G"c, "Ğ"c, "ğ"c, "Ĝ"c, "ĝ"c, "Ǧ"c, "ǧ"c, "Ġ"c, "ġ"c, "Ģ"c, "ģ"c, "Ḡ"c, "ḡ"c, "Ǥ"c, "ǥ"c})
        AddFoldings("h"c, New Char() {"H"c, "Ĥ"c, "ĥ"c, "Ḧ"c, "ḧ"c, "Ḣ"c, "ḣ"c, "Ḩ"c, "ḩ"c, "Ḥ"c, "ḥ"c, "Ḫ"c, "ḫ"c, "ẖ"c, "Ħ"c, "ħ"c})
        AddFoldings("i"c, New Char() {"I"c, "Í"c, "í"c, "Ì"c, "ì"c, "Ĭ"c, "ĭ"c, "Î"c, "î"c, "Ï"c, "ï"c, "Ḯ"c, "ḯ"c, "Ĩ"c, "ĩ"c, "Į"c, "į"c, "Ī"c, "ī"c, "Ỉ"c, "ỉ"c, "Ị"c, "ị"c,
                                     "Ḭ"c, "ḭ"c, "İ"c, "ı"c})
        AddFoldings("j"c, New Char() {"J"c, "Ĵ"c, "ĵ"c})
        AddFoldings("k"c, New Char() {"K"c, "Ḱ"c, "ḱ"c, "Ǩ"c, "ǩ"c, "Ķ"c, "ķ"c, "Ḳ"c, "ḳ"c, "Ḵ"c, "ḵ"c})
        AddFoldings("l"c, New Char() {"L"c, "Ĺ"c, "ĺ"c, "Ľ"c, "ľ"c, "Ļ"c, "ļ"c, "Ḷ"c, "ḷ"c, "Ḹ"c, "ḹ"c, "Ḽ"c, "ḽ"c, "Ḻ"c, "ḻ"c, "Ł"c, "ł"c, "Ŀ"c, "ŀ"c})
        AddFoldings("m"c, New Char() {"M"c, "Ḿ"c, "ḿ"c, "Ṁ"c, "ṁ"c, "Ṃ"c, "ṃ"c})
        AddFoldings("n"c, New Char() {"N"c, "Ń"c, "ń"c, "Ň"c, "ň"c, "Ñ"c, "ñ"c, "Ṅ"c, "ṅ"c, "Ņ"c, "ņ"c, "Ṇ"c, "ṇ"c, "Ṋ"c, "ṋ"c, "Ṉ"c, "ṉ"c})
        AddFoldings("o"c, New Char() {"O"c, "Ó"c, "ó"c, "Ò"c, "ò"c, "Ŏ"c, "ŏ"c, "Ô"c, "ô"c, "Ố"c, "ố"c, "Ồ"c, "ồ"c, "Ỗ"c, "ỗ"c, "Ổ"c, "ổ"c, "Ö"c, "ö"c, "Ő"c, "ő"c, "Õ"c, "õ"c,
                                     "Ṍ"c, "ṍ"c, "Ṏ"c, "ṏ"c, "Ø"c, "ø"c, "Ǿ"c, "ǿ"c, "Ǫ"c, "ǫ"c, "Ō"c, "ō"c, "Ṓ"c, "ṓ"c, "Ṑ"c, "ṑ"c, "Ỏ"c, "ỏ"c, "Ơ"c, "ơ"c, "Ớ"c, "ớ"c,
                                     "Ờ"c, "ờ"c, "Ỡ"c, "ỡ"c, "Ở"c, "ở"c, "Ợ"c, "ợ"c, "Ọ"c, "ọ"c, "Ộ"c, "ộ"c})
        AddFoldings("p"c, New Char() {"P"c, "Ṕ"c, "ṕ"c, "Ṗ"c, "ṗ"c})
        AddFoldings("q"c, New Char() {"Q"c})
        AddFoldings("r"c, New Char() {"R"c, "Ŕ"c, "ŕ"c, "Ř"c, "ř"c, "Ṙ"c, "ṙ"c, "Ŗ"c, "ŗ"c, "Ṛ"c, "ṛ"c, "Ṝ"c, "ṝ"c, "Ṟ"c, "ṟ"c})
        AddFoldings("s"c, New Char() {"S"c, "Ś"c, "ś"c, "Ṥ"c, "ṥ"c, "Ŝ"c, "ŝ"c, "Š"c, "š"c, "Ṧ"c, "ṧ"c, "Ṡ"c, "ṡ"c, "ẛ"c, "Ş"c, "ş"c, "Ṣ"c, "ṣ"c, "Ṩ"c, "ṩ"c, "Ș"c, "ș"c})
        AddFoldings("t"c, New Char() {"T"c, "Ť"c, "ť"c, "Ṫ"c, "ṫ"c, "Ţ"c, "ţ"c, "Ṭ"c, "ṭ"c, "Ț"c, "ț"c, "Ṱ"c, "ṱ"c, "Ṯ"c, "ṯ"c, "Ŧ"c, "ŧ"c})
        AddFoldings("u"c, New Char() {"U"c, "Ú"c, "ú"c, "Ù"c, "ù"c, "Ŭ"c, "ŭ"c, "Û"c, "û"c, "Ů"c, "ů"c, "Ü"c, "ü"c, "Ű"c, "ű"c, "Ũ"c, "ũ"c, "Ṹ"c, "ṹ"c, "Ų"c, "ų"c, "Ū"c, "ū"c,
                                     "Ṻ"c, "ṻ"c, "Ủ"c, "ủ"c, "Ư"c, "ư"c, "Ứ"c, "ứ"c, "Ừ"c, "ừ"c, "Ữ"c, "ữ"c, "Ử"c, "ử"c, "Ự"c, "ự"c, "Ụ"c, "ụ"c, "Ṳ"c, "ṳ"c, "Ṷ"c, "ṷ"c,
                                     "Ṵ"c, "ṵ"c})
        AddFoldings("v"c, New Char() {"V"c, "Ṽ"c, "ṽ"c, "Ṿ"c, "ṿ"c})
        AddFoldings("w"c, New Char() {"W"c, "Ẃ"c, "ẃ"c, "Ẁ"c, "ẁ"c, "Ŵ"c, "ŵ"c, "Ẅ"c, "ẅ"c, "Ẇ"c, "ẇ"c, "Ẉ"c, "ẉ"c})
        AddFoldings("x"c, New Char() {"X"c, "Ẍ"c, "ẍ"c, "Ẋ"c, "ẋ"c})
        AddFoldings("y"c, New Char() {"Y"c, "Ý"c, "ý"c, "Ỳ"c, "ỳ"c, "Ŷ"c, "ŷ"c, "ẙ"c, "Ÿ"c, "ÿ"c, "Ỹ"c, "ỹ"c, "Ẏ"c, "ẏ"c, "Ỷ"c, "ỷ"c, "Ỵ"c, "ỵ"c})
        AddFoldings("z"c, New Char() {"Z"c, "Ź"c, "ź"c, "Ẑ"c, "ẑ"c, "Ž"c, "ž"c, "Ż"c, "ż"c, "Ẓ"c, "ẓ"c, "Ẕ"c, "ẕ"c})
        ' The plain double quote is in this list, but FoldInPlace, IndexOfFolded, StartsWithFolded
        ' and SortFold only look up characters above 127. Within this class, ASCII keys such as
        ' this one and the capital letters A to Z take effect only through FoldChar.
        AddFoldings("'"c, New Char() {"‘"c, "’"c, "ʼ"c, "ʻ"c, "Ꞌ"c, "ꞌ"c, "＇"c, """"c, "‟"c, "„"c, "〞"c, "〟"c})
        AddFoldings("-"c, New Char() {"‒"c, "–"c, "—"c, "―"c, "⁓"c, "˗"c, "‐"c, "‑"c, "⁃"c, "−"c, "⎯"c, "─"c, "➖"c})
        AddFoldings("ε"c, New Char() {"Έ"c, "έ"c})
        AddFoldings("υ"c, New Char() {"Ύ"c, "ύ"c})
        AddFoldings("ι"c, New Char() {"Ί"c, "ί"c})
        AddFoldings("ο"c, New Char() {"Ό"c, "ό"c})
        AddFoldings("α"c, New Char() {"Ά"c, "ά"c})
        AddFoldings("η"c, New Char() {"Ή"c, "ή"c})
        ' These two Cyrillic entries keep case: the capital maps to a capital. Every other target
        ' in the map is lowercase or punctuation.
        AddFoldings("е"c, New Char() {"ё"c})
        AddFoldings("Е"c, New Char() {"Ё"c})
    End Sub

    ''' <summary>
    ''' Adds every key pointing to the same plain value. A duplicate key throws.
    ''' </summary>
    Private Shared Sub AddFoldings(value As Char, keys As Char())
        For Each key As Char In keys
            foldMap.Add(key, value)
        Next
    End Sub
#End Region

#Region "Diacritics Agnostic String Comparison"

    ''' <summary>
    ''' Removes all diacritic marks from the specified Unicode character.
    ''' </summary>
    Public Shared Function FoldChar(character As Char) As Char
        ' does not need a lock as long as items are never removed from the dictionary
        Dim value As Char
        ' Characters not in the map come back unchanged, so digits, punctuation and unlisted
        ' letters pass through. Capital ASCII letters come back lowercase.
        Return If(Not foldMap.TryGetValue(character, value), character, value)
    End Function

    ''' <summary>
    ''' Removes all diacritic marks from all characters in the specified string.
    ''' </summary>
    Public Shared Sub FoldInPlace(ByRef str As String)
        ' does not need a lock as long as items are never removed from the dictionary
        Dim sb As StringBuilder = foldBuilder
        ' Reuses this thread's builder. Length 0 doubles as the flag for "no fold happened yet" in
        ' the loop below.
        If sb Is Nothing Then
            foldBuilder = New StringBuilder(256)
            sb = foldBuilder
        Else
            sb.Length = 0
        End If

        Dim index As Integer
        With str
            For index = 0 To .Length - 1
                ' ASCII characters are never looked up, so "BEYONCÉ" becomes "BEYONCe": folded
                ' letters come out lowercase while ASCII letters keep their case. Comparisons on
                ' the result therefore need to ignore case.
                If .Chars(index) > ChrW(127) Then
                    Dim c As Char
                    If foldMap.TryGetValue(.Chars(index), c) Then
                        ' The original is copied only on the first fold, and the same index is
                        ' then overwritten. This relies on the builder having exactly the string's
                        ' length.
                        If sb.Length = 0 Then sb.Append(str)
                        sb.Chars(index) = c
                    End If
                End If
            Next
        End With

        ' When nothing folded, str keeps its original instance and no new string is made.
        If sb.Length > 0 Then str = sb.ToString()
    End Sub

    ''' <summary>
    ''' Returns the index of value in str after folding str, ignoring case ordinally. value itself
    ''' is not folded, so it only finds folded text if value holds no characters that would fold.
    ''' Because folding keeps length, the returned index is valid in the original str.
    ''' </summary>
    Public Shared Function IndexOfFolded(str As String, value As String, startIndex As Integer) As Integer
        Dim sb As StringBuilder
        Dim index As Integer
        For index = startIndex To str.Length - 1
            ' Fast path: no non-ASCII character at or after startIndex means folding could not
            ' change the searched part.
            If str.Chars(index) > ChrW(127) Then GoTo replace
        Next
        Return str.IndexOf(value, startIndex, StringComparison.OrdinalIgnoreCase)
replace:
        ' this is an optimised implementation of covering the edge cases
        ' where diacritic characters exist to compare
        sb = foldBuilder
        If sb Is Nothing Then
            foldBuilder = New StringBuilder(256)
            sb = foldBuilder
        Else
            sb.Length = 0
        End If
        ' Characters before the first non-ASCII one are copied as they are, so the folded copy
        ' keeps its length and startIndex still lines up.
        sb.Append(str, 0, index)
        Dim c As Char, i As Integer
        With str
            For i = index To .Length - 1
                c = .Chars(i)
                Dim o As Char
                If c <= ChrW(127) OrElse Not foldMap.TryGetValue(c, o) Then
                    sb.Append(c)
                Else
                    sb.Append(o)
                End If
            Next
        End With
        ' Folded chars from the map are already lowercase, and OrdinalIgnoreCase covers the ASCII
        ' case differences.
        Return sb.ToString.IndexOf(value, startIndex, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Same folding as IndexOfFolded, but the prefix test uses the caller's comparison type. Any
    ''' non-ASCII character anywhere in str forces the folded copy.
    ''' </summary>
    Public Shared Function StartsWithFolded(str As String, value As String, comparisonType As StringComparison) As Boolean
        Dim sb As StringBuilder
        Dim index As Integer
        With str
            For index = 0 To .Length - 1
                If .Chars(index) > ChrW(127) Then GoTo replace
            Next
        End With
        Return str.StartsWith(value, comparisonType)
replace:
        ' this is an optimised implementation of covering the edge cases
        ' where diacritic characters exist to compare
        sb = foldBuilder
        If sb Is Nothing Then
            foldBuilder = New StringBuilder(256)
            sb = foldBuilder
        Else
            sb.Length = 0
        End If
        sb.Append(str, 0, index)
        Dim c As Char, i As Integer
        With str
            For i = index To .Length - 1
                c = .Chars(i)
                Dim o As Char
                If c <= ChrW(127) OrElse Not foldMap.TryGetValue(c, o) Then
                    sb.Append(c)
                Else
                    sb.Append(o)
                End If
            Next
        End With
        Return sb.ToString.StartsWith(value, comparisonType)
    End Function

#End Region

#Region "Key Terms Extraction"

    ''' <summary>
    ''' Splits a search box query into key terms and group boundaries, and collects field codes from
    ''' prefixes such as "AR:". A query starting with the localised "similar:" prefix fills
    ''' similarArtists instead. keyTermFieldCodes is assigned only when at least one field prefix is
    ''' recognised, so callers must set it beforehand. Every returned term is folded by FoldInPlace.
    ''' </summary>
    Public Shared Sub ParseSearchQuery(keyTermsSearchText As String, ByRef keyTerms() As String,
        ByRef keyTermFieldIDs() As Integer, ByRef keyTermFieldCodes() As TagCode,
        ByRef similarArtists As String())
        ' Empty input returns Nothing for keyTerms and keyTermFieldIDs, while similarArtists is
        ' already reset above.
        similarArtists = Nothing
        If String.IsNullOrEmpty(keyTermsSearchText) Then
            keyTerms = Nothing
            keyTermFieldIDs = Nothing
            Return
        End If

        ' Starts empty and grows with Array.Resize. Each entry is the index in keyTerms of the
        ' last term before a boundary, and the final entry added at the end is always the last
        ' term's index.
        keyTermFieldIDs = New Integer() {}
        Dim index As Integer
        Dim fieldCode As TagCode
        Dim fieldSearchDelim As String = Localiser.GetText("Main.msg.similar", "similar") & ":"
        ' The prefix is compared ignoring case. A name of zero or one character after trimming
        ' gives an empty artist array rather than calling the lookup.
        If keyTermsSearchText.StartsWith(fieldSearchDelim, StringComparison.OrdinalIgnoreCase) Then
            Dim artistName As String = keyTermsSearchText.Substring(fieldSearchDelim.Length).Trim
            If artistName.Length <= 1 Then
                similarArtists = New String() {}
            Else
                similarArtists = ArtistData.SimilarArtists.GetSimilarArtists(artistName, AppSettings.AutoDjSettings.MinimumArtistSimilarityRating)
            End If
        Else
            Dim tagCodes As New List(Of TagCode)

            index = 0
            ' Each pass handles one colon. The scan stops when no colon is left or the colon is
            ' the last character, so "AR:" at the very end is left in the text.
            Do
                Dim nextColon As Integer = keyTermsSearchText.IndexOf(":"c, index)
                If nextColon = -1 OrElse nextColon = keyTermsSearchText.Length - 1 Then Exit Do
                ' Walks back from the colon to the character after the preceding space, or to
                ' position 0, so the candidate field name is the word directly before the colon.
                index = nextColon - 1
                Do While index >= 0 AndAlso keyTermsSearchText.Chars(index) <> " "c
                    index -= 1
                Loop
                index += 1
                fieldCode = TagCode.None
                ' When TryParseTag doesn't accept the word, one-letter and two-letter
                ' abbreviations are tried. Select Case compares exactly, so only capitals match:
                ' "A:" maps to Artist, "a:" does not.
                If TagCache.TryParseTag(keyTermsSearchText.Substring(index, nextColon - index), fieldCode) Then GoTo endfield
                If nextColon = index + 1 Then
                    Select Case keyTermsSearchText.Chars(index)
                        Case "A"c
                            fieldCode = TagCode.Artist
                        Case "C"c
                            fieldCode = TagCode.Comment
                        Case "G"c
                            fieldCode = TagCode.Genre
                        Case "K"c
                            fieldCode = TagCode.Keywords
                        Case "M"c
                            fieldCode = TagCode.Mood
                        Case "O"c
                            fieldCode = TagCode.Occasion
                        Case "P"c
                            fieldCode = TagCode.Publisher
                        Case "T"c
                            fieldCode = TagCode.Title
                        Case "Y"c
                            fieldCode = TagCode.Year
                    End Select
                    GoTo endfield
                End If
                ' Words longer than two characters that TryParseTag rejected end up with
                ' TagCode.None.
                If nextColon <> index + 2 Then GoTo endfield
                Select Case keyTermsSearchText.Substring(index, 2)
                    Case "AA"
                        fieldCode = TagCode.AlbumArtist
                    Case "AR"
                        fieldCode = TagCode.Artist
                    Case "AL"
                        fieldCode = TagCode.Album
                    Case "CO"
                        fieldCode = TagCode.Composer
                    Case "GE"
                        fieldCode = TagCode.Genre
                    Case "GR"
                        fieldCode = TagCode.Grouping
                    Case "KE"
                        fieldCode = TagCode.Keywords
                    Case "MO"
                        fieldCode = TagCode.Mood
                    Case "OC"
                        fieldCode = TagCode.Occasion
                    Case "PU"
                        fieldCode = TagCode.Publisher
                    Case "TI"
                        fieldCode = TagCode.Title
                    Case "YE"
                        fieldCode = TagCode.Year
                End Select

endfield:
                ' An unrecognised prefix, such as "3" in "3:45", is left in the text and the scan
                ' continues after its colon. A recognised one is removed with its colon, and index
                ' stays at the same place for the next search. For example, "AR:beatles TI:help"
                ' becomes "beatles help" with codes Artist then Title, if TryParseTag rejects "AR"
                ' and "TI".
                If fieldCode = TagCode.None Then
                    index = nextColon + 1
                Else
                    tagCodes.Add(fieldCode)
                    keyTermsSearchText = keyTermsSearchText.Remove(index, nextColon - index + 1)
                End If
            Loop

            ' The codes come out in the order they appear, with no link to individual terms.
            If tagCodes.Count > 0 Then keyTermFieldCodes = tagCodes.ToArray()
        End If

        Dim quotedTerms As List(Of String) = Nothing
        ' Quoted phrases are removed from the text and appended after the plain terms, so `rock
        ' "pink floyd" live` gives rock, live, pink floyd. An unclosed quote takes the rest of the
        ' text, and "" adds an empty term.
        Do
            index = keyTermsSearchText.IndexOf(""""c)
            If index = -1 Then Exit Do
            Dim endPair As Integer = keyTermsSearchText.IndexOf(""""c, index + 1)
            If quotedTerms Is Nothing Then quotedTerms = New List(Of String)
            If endPair = -1 Then
                quotedTerms.Add(keyTermsSearchText.Substring(index + 1, keyTermsSearchText.Length - index - 1))
                keyTermsSearchText = keyTermsSearchText.Remove(index, keyTermsSearchText.Length - index)
                Exit Do
            End If

            quotedTerms.Add(keyTermsSearchText.Substring(index + 1, endPair - index - 1))
            keyTermsSearchText = keyTermsSearchText.Remove(index, endPair - index + 1)
        Loop
        ' Spaces and semicolons both separate terms, and RemoveEmptyEntries drops the gaps left by
        ' removed prefixes and quotes.
        keyTerms = keyTermsSearchText.Split({" "c, ";"c}, StringSplitOptions.RemoveEmptyEntries)
        If quotedTerms IsNot Nothing Then
            Dim x As Integer = keyTerms.Length
            Array.Resize(keyTerms, x + quotedTerms.Count)
            Dim i As Integer = 0
            Do Until i >= quotedTerms.Count
                keyTerms(x + i) = quotedTerms(i)
                i += 1
            Loop
        End If

' Every change to keyTerms restarts the scan from index 0, so indexes recorded earlier refer to
' the array as it stands after each edit.
stepAgain:
        Dim j As Integer = 0
        Do Until j >= keyTerms.Length
            ' A term equal to Localiser.OrText ignoring case, or a lone "+", is a separator. If
            ' OrText is "or", then "rock or pop jazz" ends as rock, pop, jazz with keyTermFieldIDs
            ' 0 then 2.
            If String.Compare(keyTerms(j), Localiser.OrText, StringComparison.OrdinalIgnoreCase) = 0 OrElse keyTerms(j) = "+" Then
                ' Only a separator with terms on both sides is removed and recorded, at index j -
                ' 1, the term before it. A separator at position 0 stays as an ordinary term.
                If j > 0 AndAlso j < keyTerms.Length - 1 Then
                    Dim i As Integer = j
                    Do Until i >= keyTerms.Length - 1
                        keyTerms(i) = keyTerms(i + 1)
                        i += 1
                    Loop
                    Array.Resize(keyTerms, keyTerms.Length - 1)
                    Array.Resize(keyTermFieldIDs, keyTermFieldIDs.Length + 1)
                    keyTermFieldIDs(keyTermFieldIDs.Length - 1) = j - 1
                    GoTo stepAgain
                ElseIf j > 0 AndAlso keyTerms(j) = "+" Then
                    Array.Resize(keyTerms, keyTerms.Length - 1)
                    GoTo stepAgain
                End If
            Else
                ' "+" inside a term splits it in place. For "a+b+c" alone, the result is a, b, c
                ' with boundaries 0 and 1 recorded here. A term made only of "+" signs splits to
                ' nothing and is kept as it is.
                If keyTerms(j).IndexOf("+"c) <> -1 Then
                    Dim sub_terms As String() = keyTerms(j).Split({"+"c}, StringSplitOptions.RemoveEmptyEntries)
                    If sub_terms.Length > 0 Then
                        Array.Resize(keyTerms, keyTerms.Length + sub_terms.Length - 1)
                        For i As Integer = keyTerms.Length - 1 To j + sub_terms.Length Step -1
                            keyTerms(i) = keyTerms(i - sub_terms.Length + 1)
                        Next
                        ' New boundary entries go after the existing ones, at j + i - 1 for each
                        ' sub-term after the first.
                        Dim keyFieldIDsLength As Integer = keyTermFieldIDs.Length - 1
                        Array.Resize(keyTermFieldIDs, keyTermFieldIDs.Length + sub_terms.Length - 1)
                        For i As Integer = 0 To sub_terms.Length - 1
                            keyTerms(j + i) = sub_terms(i)
                            If i > 0 Then keyTermFieldIDs(keyFieldIDsLength + i) = j + i - 1
                        Next
                        GoTo stepAgain
                    End If
                End If
            End If
            j += 1
        Loop

        ' The closing boundary is the last term's index. When no terms are left, for example a
        ' query of only spaces, this entry is -1.
        Array.Resize(keyTermFieldIDs, keyTermFieldIDs.Length + 1)
        keyTermFieldIDs(keyTermFieldIDs.Length - 1) = keyTerms.Length - 1
        For i As Integer = keyTerms.Length - 1 To 0 Step -1
            FoldInPlace(keyTerms(i))
        Next
    End Sub

#End Region

#Region "Translating Encoded Strings"

    ''' <summary>
    ''' Decodes Base64 after cutting trailing junk. Scanning from the end, everything after the last
    ''' letter, digit, "+", "/" or "=" is removed. If an "=" then exists before the end, everything
    ''' after the last "=" is removed too. For example, "abcd==\r\n" and "abcd==x" both become
    ''' "abcd==". Convert.FromBase64String still throws a FormatException on anything left invalid.
    ''' </summary>
    Public Shared Function DecodeBase64Lenient(data As String) As Byte()
        Dim k As Integer
        ' The loop stops at index 1, so a first character is never examined. Char.IsLetterOrDigit
        ' also accepts non-ASCII letters.
        For k = data.Length - 1 To 1 Step -1
            Dim i As Char = data.Chars(k)
            If _
                Char.IsLetterOrDigit(i) OrElse i = "+"c OrElse i = "/"c OrElse i = "="c Then
                If k < data.Length - 1 Then data = data.Substring(0, k + 1)
                k = data.LastIndexOf("="c)
                If (k <> -1) AndAlso (k < data.Length - 1) Then data = data.Substring(0, k + 1)
                Exit For
            End If
        Next
        Return Convert.FromBase64String(data)
    End Function

#End Region

#Region "Formatting Strings Into Other Strings"

    ''' <summary>
    ''' Picks the index heading for a sorted list entry. An empty string gives "#" or the unknown
    ''' text, depending on useHashForOther.
    ''' </summary>
    Public Shared Function GetIndexKey(str As String, useHashForOther As Boolean) As String
        Dim fg As String

        If str.Length = 0 Then
            fg = If(useHashForOther, "#", Localiser.UnknownText)
        Else
            ' When the current culture's sort key for the first two characters is exactly 8 bytes
            ' long, both characters form the heading in upper case.
            Dim c As Boolean = str.Length <> 1 AndAlso sortCompareInfo.GetSortKey(str.Substring(0, 2)).KeyData.Length = 8
            If c Then
                fg = str.Substring(0, 2).ToUpper
            Else
                ' Otherwise the first character is folded, so "élan" files under "E". A non-letter
                ' gives "#" or "0-9".
                Dim chr As Char = FoldChar(str.Chars(0))
                If Not Char.IsLetter(chr) Then
                    fg = If(useHashForOther, "#", "0-9")
                Else
                    fg = Char.ToUpper(chr)
                End If
            End If
        End If
        Return fg
    End Function

    ''' <summary>
    ''' Empty or Nothing gives the unknown text. Line breaks are removed, and text over 25
    ''' characters is cut to 22 plus "...".
    ''' </summary>
    Public Shared Function TruncateForMenu(str As String) As String
        If String.IsNullOrEmpty(str) Then Return Localiser.UnknownText
        str = str.Replace(vbCr, "").Replace(vbLf, "")
        Dim length As Integer = 25
        ' "&" is doubled after truncation so a menu shows it literally instead of as an access
        ' key. The result can therefore be longer than 25 characters.
        Return If(str.Length <= length, str, str.Substring(0, length - 3) & "...").Replace("&", "&&")
    End Function

    ''' <summary>
    ''' Turns a rating into a star count. Values 0 to 5 are printed as they are, exact multiples of
    ''' 20 up to 100 become whole stars, and anything else is divided by 20 with one decimal.
    ''' </summary>
    Public Shared Function FormatStarRating(rating As Integer) As String
        If rating < 0 Then Return ""
        Select Case rating
            Case 0 To 5
                Return rating.ToString()
            Case 20, 40, 60, 80, 100
                Return (rating \ 20).ToString()
            Case Else
                ' Examples: 50 becomes "2.5" and 10 becomes "0.5". The decimal separator follows
                ' the current culture.
                Return (rating / 20).ToString("0.0")
        End Select
    End Function

    ''' <summary>
    ''' Returns a numeric tag value, or -1 when the stored text is not a number. TagCode.Rating
    ''' takes its value from file.aega() with no parsing.
    ''' </summary>
    Public Shared Function GetNumericTag(file As MediaFile, field As TagCode) As Double
        Dim s As Double
        If field = TagCode.Rating Then
            s = file.aega()
        Else
            Dim fldStr As String = file.GetTagValue(field)
            ' Double.TryParse uses the current culture, so the decimal separator must match it.
            If Not Double.TryParse(fldStr, s) Then Return -1

            ' With automatic album ratings and half ratings disabled, a positive album rating is
            ' rounded to a multiple of 20, with midpoints going up: 50 becomes 60.
            If field = TagCode.RatingAlbum AndAlso TagSettings.TagWriteSettings.AutoCalcAlbumRatings Then
                If s > 0 AndAlso TagSettings.TagWriteSettings.DisableHalfRatings Then
                    s = Math.Round(s / 20, MidpointRounding.AwayFromZero) * 20
                End If
            Else
                ' For every other field, and for album ratings when automatic calculation is off,
                ' values above 0 and up to 5 are multiplied by 20: "4" becomes 80.
                If s > 0 AndAlso s <= 5 Then s = s * 20
            End If
        End If
        Return s
    End Function

    ''' <summary>
    ''' Puts the last-played date into a relative bucket counted in whole calendar days from today.
    ''' </summary>
    Public Shared Function DescribeLastPlayed(item As MediaFile) As String
        Dim dt_local As DateTime = DateTime.Now
        Dim compDate As DateTime = dt_local.Date
        dt_local = If(Not item.HasAlbum(), item.aedy, AppState.AggregateFunctions.htx(item.GetAlbumKey()))

        ' ToLocalTime leaves a Local value unchanged and treats an Unspecified one as UTC.
        dt_local = dt_local.ToLocalTime()

        Dim listenedDate As DateTime = dt_local.Date

        If 0 = DateTime.Compare(compDate, listenedDate) Then
            Return Localiser.GetText("Main.msg.Today", "Today")
        End If

        ' Buckets by day difference: 1 gives Yesterday, 2 to 6 Last 7 Days, 7 to 29 Last Month, 30
        ' to 89 Last 3 Months, 90 to 364 Last Year, and anything more Not Recent. A future date
        ' gives a negative difference and lands in Last 7 Days.
        Dim i As Integer = compDate.Subtract(listenedDate).Days

        If i = 1 Then
            Return Localiser.GetText("Main.msg.Yesterday", "Yesterday")
        ElseIf i < 7 Then
            Return Localiser.GetText("Main.msg.LastWeek", "Last 7 Days")
        ElseIf i < 30 Then
            Return Localiser.GetText("Main.msg.LastMont", "Last Month")
        ElseIf i < 90 Then
            Return Localiser.GetText("Main.msg.Last3Mon", "Last 3 Months")
        ElseIf i < 365 Then
            Return Localiser.GetText("Main.msg.LastYear", "Last Year")
        Else
            Return Localiser.GetText("Main.msg.NotRecent", "Not Recent")
        End If
    End Function

    ''' <summary>
    ''' Builds a count phrase such as "3 files". 0 and 1 use their own texts, and larger values are
    ''' written with thousands grouping.
    ''' </summary>
    Public Shared Function FormatCount(kind As CountKind, value As Integer) As String
        Select Case value
            Case 0
                Return noneTexts(CInt(kind))
            Case 1
                Return oneTexts(CInt(kind))
            Case Else
                ' When Localiser.IsLargeTranslation returns False, the single many text is used
                ' and the plural variants below are skipped.
                If Not Localiser.IsLargeTranslation() Then
                    Return String.Format(manyTexts(CInt(kind)), value.ToString("#,##0"))
                End If

                ' Picks a plural variant from the last two digits. 11 to 14 count as 0, otherwise
                ' the last digit is used: 22 goes to the "9:24" key, 21 to "9:1", and 112 or 25 to
                ' "9:059". Each lookup passes the plain many text as its second argument.
                Dim index As Integer = If((value Mod 100 >= 11 AndAlso value Mod 100 <= 14), 0, (value Mod 10))
                Dim translated_format As String = manyTexts(CInt(kind))
                ' A negative value gives a negative remainder that matches no case, so the many
                ' text is used unchanged.
                Select Case index
                    Case 0, 5, 6, 7, 8, 9
                        translated_format = Localiser.GetText(pluralKeys(CInt(kind)) & "9:059", translated_format)
                    Case 1
                        translated_format = Localiser.GetText(pluralKeys(CInt(kind)) & "9:1", translated_format)
                    Case 2, 3, 4
                        translated_format = Localiser.GetText(pluralKeys(CInt(kind)) & "9:24", translated_format)
                End Select

                Return String.Format(translated_format, value.ToString("#,##0"))
        End Select
    End Function

    ''' <summary>
    ''' For 1, every "1" is stripped from the one text, leaving the noun, for example "file". Any
    ''' other value gives the full phrase with its number.
    ''' </summary>
    Public Shared Function GetUnitNoun(kind As CountKind, value As Integer) As String
        If value = 1 Then Return oneTexts(CInt(kind)).Replace("1", "").Trim()
        Return FormatCount(kind, value)
    End Function

    ''' <summary>
    ''' One add with at most one update gives the singular message. Otherwise the count is "adds of
    ''' upds" (or "adds / upds" for large translations), or just adds when upds is 0 or equal to
    ''' adds: 3 and 5 give "3 of 5".
    ''' </summary>
    Public Shared Function FilesUpdatedMessage(adds As Integer, upds As Integer) As String
        If adds = 1 AndAlso upds <= 1 Then Return Localiser.GetText("Tag.msg.1fhbu", "1 file has been updated")
        Return String.Format(Localiser.GetText("Tag.msg.fhbu", "{0} files have been updated"),
            If(upds = 0 OrElse adds = upds, adds.ToString(), adds.ToString() & If(Localiser.IsLargeTranslation(), " / ", " of ") & upds.ToString))
    End Function

    ''' <summary>
    ''' Joins the non-zero parts with ", ", for example "2 files added, 1 file removed". All three
    ''' being zero gives "".
    ''' </summary>
    Public Shared Function FormatChangeSummary(adds As Integer, upds As Integer, removes As Integer) As String
        Dim output As String

        If adds = 0 Then
            output = ""
        Else
            output = String.Format(Localiser.GetText("Main.msg.0ad", "{0} added"), FormatCount(CountKind.Files, adds))
        End If

        If upds > 0 Then
            output &= If(output.Length = 0, "", ", ") &
                String.Format(Localiser.GetText("Main.msg.0up", "{0} updated"), FormatCount(CountKind.Files, upds))
        End If

        If removes > 0 Then
            output &= If(output.Length = 0, "", ", ") &
                String.Format(Localiser.GetText("Main.msg.0re", "{0} removed"), FormatCount(CountKind.Files, removes))
        End If

        Return output
    End Function

    ''' <summary>
    ''' Like GetUnitNoun, but for values other than 1 it removes "{0}" from the many text, so "{0}
    ''' files" becomes "files".
    ''' </summary>
    Public Shared Function UnitWithoutCount(kind As CountKind, value As Integer) As String
        If value = 1 Then Return oneTexts(CInt(kind)).Replace("1", "").Trim()
        Return manyTexts(CInt(kind)).Replace("{0}", "").Trim()
    End Function

    ''' <summary>
    ''' Returns the text before the first semicolon, or the whole string when there is none.
    ''' </summary>
    Public Shared Function TakeFirstPart(str As String) As String
        Dim index = str.IndexOf(";"c)
        If index = -1 Then
            Return str
        End If
        Return str.Substring(0, index)
    End Function

    ''' <summary>
    ''' YearOnly is shown under the Year tag's name.
    ''' </summary>
    Public Shared Function UnknownTagMessage(_tagcode As TagCode) As String
        Return String.Format(Localiser.GetText("Main.msg.Unkn{0", "Unknown {0}"),
                        TagCache.GetTagName(If(_tagcode = TagCode.YearOnly, TagCode.Year, _tagcode)))
    End Function

    ''' <summary>
    ''' Text that isn't a UShort, including negatives, comes back unchanged. "0" and values above
    ''' 3999 give "" from the integer overload.
    ''' </summary>
    Public Shared Function ToRoman(value As String) As String
        If String.IsNullOrEmpty(value) Then
            Return ""
        End If
        Dim number As UShort
        If Not UShort.TryParse(value, number) Then
            Return value
        End If

        Return ToRoman(CInt(number))
    End Function

    ''' <summary>
    ''' Converts one decimal digit at a time from the thousands down. 1994 gives M (1000), CM (900),
    ''' XC (90), IV (4), so the result is MCMXCIV. Out-of-range numbers return "".
    ''' </summary>
    Public Shared Function ToRoman(number As Integer) As String
        If number <= 0 OrElse number > 3999 Then
            Return ""
        End If
        Dim romanNum As New StringBuilder(16)

        For keyDenomPower As Integer = 3 To 0 Step -1
            Dim keyDenom As Integer = CInt(Math.Pow(10, keyDenomPower))
            If number >= keyDenom Then
                Dim numDenoms As Integer = number \ keyDenom
                number -= numDenoms * keyDenom
                romanNum.Append(romanDigits(keyDenomPower)(numDenoms))
            End If
        Next

        Return romanNum.ToString()
    End Function

    ''' <summary>
    ''' Returns the index of the " (" that opens a trailing bracketed part, or -1 when there is none
    ''' or it starts at position 0.
    ''' </summary>
    Public Shared Function FindTrailingParenthesis(str As String) As Integer
        If Not str.EndsWith(")") Then Return -1
        Dim second_s1 As Integer = str.LastIndexOf(" (", StringComparison.Ordinal)
        If second_s1 <= 0 Then Return -1
        ' When the text ends with "))", the search moves back to the previous " (": in "Song (Live
        ' (Remix))" this is the index of " (Live".
        If Not str.EndsWith("))", StringComparison.Ordinal) Then Return second_s1
        Return str.LastIndexOf(" (", second_s1 - 1, StringComparison.Ordinal)
    End Function

    ''' <summary>
    ''' Splits on LF and drops one trailing CR, or two when a line ends with CR CR. Nothing gives an
    ''' empty array, and "" gives one empty entry.
    ''' </summary>
    Public Shared Function ParseLines(strData As String) As TextEntry()
        If strData Is Nothing Then Return New TextEntry() {}

        Dim i As Integer
        Dim str_split As String() = strData.Split(CChar(vbLf))
        Dim output(str_split.Length - 1) As TextEntry
        Dim s As String

        For i = 0 To str_split.Length - 1
            s = str_split(i)
            ' The Text fields are set on array slots that were never created with New, which
            ' relies on TextEntry being a value type.
            If Not s.EndsWith(vbCr) Then
                output(i).Text = str_split(i)
            ElseIf s.EndsWith(vbCr & vbCr) Then
                output(i).Text = str_split(i).Substring(0, s.Length - 2)
            Else
                output(i).Text = str_split(i).Substring(0, s.Length - 1)
            End If
        Next

        Return output
    End Function

    ''' <summary>
    ''' Only strings that start with ChrW(1) are changed. Text between a later pair of ChrW(1)
    ''' markers is removed with both markers, and the leading marker is dropped at the end.
    ''' </summary>
    Public Shared Function StripControlDelimiters(str As String) As String
        If str.Length = 0 Then Return str
        If str.Chars(0) <> ChrW(1) Then Return str
        ' Traces: ChrW(1) "A" ChrW(1) "B" ChrW(1) "C" gives "AC". ChrW(1) "A" ChrW(1) "B" gives
        ' "B", since an unpaired marker returns what follows it.
        Dim lastFido As Integer = str.IndexOf(ChrW(1), 1)
        Do While lastFido <> -1
            Dim nextFido As Integer = str.IndexOf(ChrW(1), lastFido + 1)
            If nextFido = -1 Then Return str.Substring(lastFido + 1)
            str = str.Remove(lastFido, nextFido - lastFido + 1)
            lastFido = str.IndexOf(ChrW(1), lastFido)
        Loop
        Return str.Substring(1)
    End Function
#End Region

#Region "Translating Iterator Strings"
    ''' <summary>
    ''' Finds queryStr only where it stands as a whole word: at a string edge or next to a separator
    ''' or punctuation character. Char.IsSeparator does not include tabs or line breaks, so those do
    ''' not count as word edges.
    ''' </summary>
    Public Shared Function IndexOfWord(sourceStr As String, queryStr As String, startIndex As Integer, comparisonType As StringComparison) As Integer
        If sourceStr Is Nothing Then Return -1
        Dim foundIndex As Integer

        Do
            foundIndex = sourceStr.IndexOf(queryStr, startIndex, comparisonType)
            If foundIndex = -1 Then Return -1
            Dim i As Integer = foundIndex + queryStr.Length

            If foundIndex = 0 OrElse
                Char.IsSeparator(sourceStr.Chars(foundIndex - 1)) OrElse
                Char.IsPunctuation(sourceStr.Chars(foundIndex - 1)) Then
                If i = sourceStr.Length OrElse
                    Char.IsSeparator(sourceStr.Chars(i)) OrElse
                    Char.IsPunctuation(sourceStr.Chars(i)) Then
                    ' found a word boundary
                    Return foundIndex
                End If
            End If

            ' Searching resumes one character past the end of the rejected match. For "cats cat"
            ' and "cat", the first hit at 0 is rejected and the search resumes at 4, finding 5.
            startIndex = i + 1
        Loop While startIndex < sourceStr.Length
        Return -1
    End Function

#End Region

#Region "Translating Array Strings"

    ''' <summary>
    ''' Checks that compareTo appears at startPos as a separate space-delimited word. The first
    ''' character is not compared, because callers only call this after seeing "a" or "t" there, so
    ''' compareTo must be lowercase.
    ''' </summary>
    Private Shared Function MatchesWordAt(word As String, startPos As Integer, compareTo As String) As Boolean
        If (startPos > 0 AndAlso word.Chars(startPos - 1) <> " "c) OrElse
            (startPos + compareTo.Length > word.Length) OrElse
            (startPos + compareTo.Length < word.Length AndAlso word.Chars(startPos + compareTo.Length) <> " "c) Then
            Return False
        End If

        Dim i As Integer
        ' Later characters are only lowercased, not folded, so an accented letter inside the word
        ' prevents a match.
        For i = 1 To compareTo.Length - 1
            If Char.ToLower(word.Chars(startPos + i)) <> compareTo.Chars(i) Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Compares two names while ignoring spaces, case, the word "the" and listed diacritics, and
    ''' treats the word "and" as "&amp;". "The Beatles" equals "beatles", and "Simon and Garfunkel"
    ''' equals "Simon &amp; Garfunkel".
    ''' </summary>
    Public Shared Function EqualsIgnoringArticles(arrStr As String, value As String) As Boolean
        Dim char1, char2 As Char
        ' With either string empty or Nothing, VB string equality treats Nothing as "", so Nothing
        ' and "" compare as equal.
        If String.IsNullOrEmpty(arrStr) OrElse String.IsNullOrEmpty(value) Then Return arrStr = value
        Dim i, j As Integer
        Do
            If i < arrStr.Length Then
                char1 = SortFold(arrStr.Chars(i))
                ' After "and", i moves two places here and one more at the loop end, skipping the
                ' whole word.
                If char1 = "a"c Then
                    If MatchesWordAt(arrStr, i, "and") Then
                        i += 2
                        char1 = "&"c
                    End If
                ElseIf char1 = "t"c AndAlso MatchesWordAt(arrStr, i, "the") Then
                    i += 4
                    Continue Do
                ElseIf char1 = " "c Then
                    i += 1
                    Continue Do
                End If
            End If

            ' Advances j past spaces and "the" in value until a character to compare is found.
            ' When arrStr has run out, this still runs, so trailing spaces or articles in value
            ' are ignored.
            Do
                If j >= value.Length Then
                    Exit Do
                End If

                char2 = SortFold(value.Chars(j))
                If char2 = "a"c Then
                    If Not MatchesWordAt(value, j, "and") Then
                        Exit Do
                    End If
                    j += 2
                    char2 = "&"c
                    Exit Do
                End If
                If char2 = "t"c AndAlso MatchesWordAt(value, j, "the") Then
                    j += 4
                Else
                    If char2 <> " "c Then
                        Exit Do
                    End If
                    j += 1
                End If
            Loop

            ' Once either side is exhausted, the strings match only if both are.
            If (i >= arrStr.Length) OrElse (j >= value.Length) Then
                Return (i >= arrStr.Length) AndAlso (Not (j < value.Length))
            End If

            If char1 <> char2 Then Return False
            i += 1
            j += 1
        Loop
    End Function

    ''' <summary>
    ''' Builds a sort key in the same way EqualsIgnoringArticles compares: folded, lowercase, spaces
    ''' removed, "the" dropped and "and" written as "&amp;". "Simon and Garfunkel" gives
    ''' "simon&amp;garfunkel". When "the" ends the string, its "t" is kept.
    ''' </summary>
    Public Shared Function NormalizeForSort(str As String) As String
        If str Is Nothing Then Return Nothing

        ' Separate per-thread builder from foldBuilder, so the sort and fold helpers don't
        ' overwrite each other's work.
        Dim s As StringBuilder = sortBuilder
        If s Is Nothing Then
            sortBuilder = New StringBuilder(256)
            s = sortBuilder
        Else
            s.Length = 0
        End If
        Dim counter As Integer = 0
        Dim nextChar As Char
        While counter < str.Length
            nextChar = SortFold(str.Chars(counter))
            If nextChar = "a"c Then
                If MatchesWordAt(str, counter, "and") Then
                    counter += 2
                    nextChar = "&"c
                End If
            ElseIf nextChar = "t"c AndAlso MatchesWordAt(str, counter, "the") Then
                counter += 4
                If counter < str.Length Then Continue While
            ElseIf nextChar = " "c Then
                counter += 1
                If counter < str.Length Then Continue While
            End If
            s.Append(nextChar)
            counter += 1
        End While
        If s.Length > 0 AndAlso s.Chars(s.Length - 1) = " "c Then
            s.Length -= 1
        End If
        Return s.ToString()
    End Function

    ''' <summary>
    ''' Non-ASCII characters in the map are folded; everything else, including unmapped accented
    ''' letters, is only lowercased.
    ''' </summary>
    Private Shared Function SortFold(c As Char) As Char
        ' does not need a lock as long as items are never removed from the dictionary
        Dim value As Char
        If c > ChrW(127) AndAlso foldMap.TryGetValue(c, value) Then Return value

        Return Char.ToLower(c)
    End Function

    ''' <summary>
    ''' True when one of the first j + 1 items equals g, ignoring case ordinally. A negative j
    ''' always gives False.
    ''' </summary>
    Public Shared Function ContainsWithin(ByVal s As String(), ByVal g As String, ByVal j As Integer) As Boolean
        Dim i As Integer
        For i = 0 To s.Length - 1
            If i > j Then
                Return False
            End If
            If String.Compare(s(i), g, StringComparison.OrdinalIgnoreCase) = 0 Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Adds q_str unless an item already equals it, ignoring case ordinally. The list is scanned
    ''' linearly.
    ''' </summary>
    Public Shared Sub AddIfMissing(source_l As List(Of String), q_str As String)
        Dim num1 As Integer = source_l.Count - 1
        Dim i1 As Integer = 0
        Do While i1 <= num1
            If String.Compare(source_l(i1), q_str, StringComparison.OrdinalIgnoreCase) = 0 Then Exit Sub
            i1 += 1
        Loop

        source_l.Add(q_str)
    End Sub

    ''' <summary>
    ''' Fills values with the non-empty pieces of str split at c and returns the index of the last
    ''' slot filled, or -1 when there are none. "a; b;;c" fills a, b, c and returns 2. Leading
    ''' spaces are trimmed from pieces after the first unless c is the null character, and trailing
    ''' spaces are never trimmed.
    ''' </summary>
    Public Shared Function SplitInto(ByVal str As String, ByVal c As Char, ByVal values As String()) As Integer
        Dim startIndex As Integer = 0
        Dim array_version As Integer = 0
        Dim wordDelim As Integer
        Dim word As String

        Do
            wordDelim = str.IndexOf(c, startIndex)

            If wordDelim = -1 Then
                If startIndex = 0 Then
                    word = str
                Else
                    If c <> vbNullChar Then
                        Do While startIndex < str.Length AndAlso str.Chars(startIndex) = " "c
                            startIndex += 1
                        Loop
                        word = str.Substring(startIndex)
                    Else
                        word = str.Substring(startIndex)
                    End If
                End If

                ' A trailing empty piece, as in "a;", is not stored, so the result is one less
                ' than the next free slot.
                If word.Length = 0 Then
                    Return array_version - 1
                End If

                values(array_version) = word

                Return array_version
            Else
                If c <> vbNullChar AndAlso startIndex > 0 Then
                    Do While startIndex < str.Length AndAlso str.Chars(startIndex) = " "c
                        startIndex += 1
                    Loop
                End If
                word = str.Substring(startIndex, wordDelim - startIndex)

                If word.Length > 0 Then
                    values(array_version) = word

                    ' When the buffer is full the rest of str is ignored.
                    If array_version = values.Length - 1 Then
                        Return array_version
                    Else
                        array_version += 1
                    End If
                End If

                startIndex = wordDelim + 1
            End If
        Loop
    End Function

    ''' <summary>
    ''' Copies the pieces out of the shared buffer under the lock and clears the used slots. An
    ''' empty string gives an empty array, and at most 256 pieces come back.
    ''' </summary>
    Public Shared Function SplitList(str As String) As String()
        SyncLock splitBuffer
            Dim num_str As Integer = SplitInto(str, ";"c, splitBuffer)
            Dim num_split(num_str) As String
            Array.Copy(splitBuffer, num_split, num_str + 1)
            Array.Clear(splitBuffer, 0, num_str + 1)
            Return num_split
        End SyncLock
    End Function

    ''' <summary>
    ''' Compares each list item with singlev using current-culture ignore-case. Finally clears the
    ''' buffer even when returning early.
    ''' </summary>
    Public Shared Function ContainsItem(str As String, singlev As String) As Boolean
        SyncLock splitBuffer
            Dim k As Integer = SplitInto(str, ";"c, splitBuffer)
            Try
                Dim n As Integer
                For n = 0 To k
                    If String.Compare(splitBuffer(n), singlev, StringComparison.CurrentCultureIgnoreCase) = 0 Then Return True
                Next
                Return False
            Finally
                Array.Clear(splitBuffer, 0, k + 1)
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' Removes entries that differ only in case. The first casing met is kept, since HashSet
    ''' ignores later equal adds. The result order is whatever the set enumerates.
    ''' </summary>
    Public Shared Function DistinctIgnoreCase(infoArr As List(Of String)) As String()
        If infoArr Is Nothing Then Return Nothing
        If infoArr.Count <= 1 Then Return infoArr.ToArray()

        Dim infoHSet As HashSet(Of String) = New HashSet(Of String)(infoArr, StringComparer.OrdinalIgnoreCase)

        Dim n_infoArr(infoHSet.Count - 1) As String
        infoHSet.CopyTo(n_infoArr, 0)
        Return n_infoArr
    End Function

    ''' <summary>
    ''' Empty or Nothing gives "". The string is built by repeated concatenation.
    ''' </summary>
    Public Shared Function JoinWithChar(field As String(), separator As Char) As String
        If field Is Nothing OrElse field.Length = 0 Then Return ""

        Dim output As String = field(0)
        Dim i As Integer
        For i = 1 To field.Length - 1
            output &= separator & field(i)
        Next
        Return output
    End Function

    ''' <summary>
    ''' Sorts a copy with AppEnvironment.PathComparer and joins it with null characters. The
    ''' collection itself is left unsorted.
    ''' </summary>
    Public Shared Function JoinSorted(dataCollection As ICollection(Of String)) As String
        If dataCollection.Count = 0 Then Return ""
        Dim data(dataCollection.Count - 1) As String
        dataCollection.CopyTo(data, 0)
        Array.Sort(data, AppEnvironment.PathComparer)
        Dim buf As String = data(0)
        Dim n As Integer
        Dim count As Integer = data.Length - 1
        For n = 1 To count
            buf &= vbNullChar & data(n)
        Next
        Return buf
    End Function

    ''' <summary>
    ''' Joins with "; ". An empty array gives "".
    ''' </summary>
    Public Shared Function JoinSemicolon(itemField() As String) As String
        If itemField.Length = 0 Then Return ""

        Dim sb As String = itemField(0)
        Dim i As Integer
        For i = 1 To itemField.Length - 1
            sb &= "; " & itemField(i)
        Next

        Return sb
    End Function

    ''' <summary>
    ''' Joins at most truncate_count items with "; ". The first item is always included, even when
    ''' truncate_count is 0 or less.
    ''' </summary>
    Public Shared Function JoinUpTo(itemField() As String, truncate_count As Integer) As String
        If itemField.Length = 0 Then Return ""

        Dim data As String = itemField(0)
        Dim n As Integer
        Dim count As Integer = itemField.Length - 1
        For n = 1 To count
            If n >= truncate_count Then Exit For
            data &= "; " & itemField(n)
        Next
        Return data
    End Function

    ''' <summary>
    ''' Keeps the text before the first featuring separator: "Artist feat. Other" gives "Artist".
    ''' With RemoveEmptyEntries, a value that starts with a separator keeps its first non-empty
    ''' piece, and a value made only of separators comes back unchanged.
    ''' </summary>
    Public Shared Function StripFeaturing(fieldValue As String) As String
        Dim field() As String = fieldValue.Split(featuringSeparators, StringSplitOptions.RemoveEmptyEntries)
        If field.Length = 0 Then Return fieldValue

        ' TrimEnd with an empty character array trims trailing white space.
        Return field(0).TrimEnd(New Char() {})
    End Function

#End Region

#Region "Translating Encoded Strings"
    Public Shared Function StripHtml(htmlData As String) As String
        ' The non-greedy pattern removes each tag on its own rather than everything from the first
        ' "<" to the last ">". ChrW(146) is then replaced with an apostrophe before entities are
        ' decoded.
        htmlData = Regex.Replace(htmlData, "<.*?>", "").Replace(ChrW(146), "'"c)

        Return DecodeHtmlEntities(htmlData)
    End Function

    Public Shared Function DecodeHtmlEntities(encodedStr As String) As String
        Dim i As Integer = 0,
            j As Integer
        Dim varcode As String
        Dim nextChar As Char
        Dim code As Integer
        Do
            i = encodedStr.IndexOf("&"c, i)
            If i = -1 Then Exit Do
            j = encodedStr.IndexOf(";"c, i)
            If j = -1 Then Exit Do
            varcode = encodedStr.Substring(i, j - i + 1)

            ' No entity in the table or decimal form is longer than 8 characters, counting "&" and
            ' ";", so longer spans are skipped one character at a time.
            If varcode.Length > 8 Then
                i += 1
            ElseIf htmlEntities.TryGetValue(varcode, nextChar) Then
                i = 0
                encodedStr = encodedStr.Replace(varcode, nextChar)
            ElseIf varcode.Length >= 5 AndAlso Integer.TryParse(varcode.Substring(2, varcode.Length - 3), code) Then
                i = 0
                Try
                    encodedStr = encodedStr.Replace(varcode, ChrW(code))
                Catch
                    i = j
                End Try
            Else
                i += 1
            End If
        Loop
        Return DecodeUnicodeEscapes(encodedStr)
    End Function

    Public Shared Function DecodeUnicodeEscapes(unicodeStr As String) As String
        Dim i As Integer = 0,
            j As Integer
        Do
            i = unicodeStr.IndexOf("\u", i, StringComparison.Ordinal)
            If i = -1 Then Exit Do
            If i + 6 > unicodeStr.Length OrElse Not Integer.TryParse(unicodeStr.Substring(i + 2, 4), NumberStyles.HexNumber, Nothing, j) Then
                i += 2
                Continue Do
            End If
            Try
                unicodeStr = unicodeStr.Replace(unicodeStr.Substring(i, 6),
                    If(j = 8211 OrElse j = 8212, "-"c, If(j = 8220 OrElse j = 8221, """"c, ChrW(j))))
            Catch
            End Try
            i = 0
        Loop
        Return unicodeStr
    End Function

#End Region

#Region "Translating Strings With Rich Text"

    ''' <summary>
    ''' Tabs become spaces and then all spaces are removed. Other white space such as line breaks
    ''' stays.
    ''' </summary>
    Public Shared Function RemoveSpaces(s As String) As String
        Return s.Replace(ControlChars.Tab, " "c).Replace(" ", "")
    End Function

    ''' <summary>
    ''' Capitalises the first character of each word and lowercases the rest. "o'NEIL-smith jr."
    ''' gives "O'neil-Smith Jr.".
    ''' </summary>
    Public Shared Function ToTitleCase(text As String) As String
        If text.Length = 0 Then Return ""
        Dim e As New StringBuilder(text)
        Dim currentPos As Integer = 0
        Do While currentPos < e.Length
            If Char.IsLower(e.Chars(currentPos)) Then e.Chars(currentPos) = Char.ToUpper(e.Chars(currentPos))
            currentPos += 1
            Do While currentPos < e.Length
                Dim finalChar As Char = e.Chars(currentPos)
                ' AndAlso binds tighter than OrElse, so a word ends at any separator or at
                ' punctuation other than an apostrophe. Tabs and line breaks are neither, so they
                ' don't start a new word.
                If Char.IsSeparator(finalChar) OrElse Char.IsPunctuation(finalChar) AndAlso (finalChar <> "'"c) _
                Then
                    Exit Do
                Else
                    If Char.IsUpper(finalChar) Then
                        e.Chars(currentPos) = Char.ToLower(finalChar)
                    End If
                End If
                currentPos += 1
            Loop
            ' Skips the separators and punctuation between words, so the next loop pass
            ' capitalises the first character after them.
            Do While currentPos < e.Length
                Dim nextChar As Char = e.Chars(currentPos)
                If (Char.IsSeparator(nextChar) OrElse Char.IsPunctuation(nextChar)) Then
                    currentPos += 1
                Else
                    Exit Do
                End If
            Loop
        Loop
        Return e.ToString()
    End Function

    ''' <summary>
    ''' Turns tabs into spaces and lone CR or lone LF into Environment.NewLine, keeping CRLF pairs.
    ''' A string that needs none of this is returned as the same instance.
    ''' </summary>
    Public Shared Function NormalizeNewlines(strData As String) As String
        Dim needsConversion As Boolean = False
        Dim currentPos As Integer = 0
        Do While currentPos < strData.Length
            Select Case strData.Chars(currentPos)
                Case ControlChars.Tab, ControlChars.Lf
                    needsConversion = True
                ' A CR followed by LF is stepped over with the LF, so only a bare CR or a CR at
                ' the end triggers conversion.
                Case ControlChars.Cr
                    currentPos += 1
                    If currentPos = strData.Length OrElse strData.Chars(currentPos) <> ControlChars.Lf Then
                        needsConversion = True
                    End If
            End Select
            If needsConversion Then Exit Do
            currentPos += 1
        Loop

        If Not needsConversion Then
            Return strData
        End If

        ' Capacity adds about a ninth to leave room for line breaks that grow from one character
        ' to two.
        Dim final_val As New StringBuilder(strData.Length * 10 \ 9)
        Dim i As Integer
        For i = 0 To strData.Length - 1
            Select Case strData.Chars(i)
                Case ControlChars.Tab
                    final_val.Append(" "c)
                Case ControlChars.Cr
                    ' The CR of a CRLF pair is skipped, and the following LF emits the single
                    ' newline.
                    If (i + 1 <> strData.Length) AndAlso (strData.Chars(i + 1) = ControlChars.Lf) Then
                        Continue For
                    End If

                    final_val.Append(Environment.NewLine)
                Case ControlChars.Lf
                    final_val.Append(Environment.NewLine)
                Case Else
                    final_val.Append(strData.Chars(i))
            End Select
        Next

        Return final_val.ToString()
    End Function

#End Region

#Region "Translating Numeric Strings"
    ''' <summary>
    ''' Succeeds only with exactly one "/": "3/12" gives "3" and "12", while "1/2/3" or text without
    ''' a slash returns False and leaves both outputs untouched.
    ''' </summary>
    Public Shared Function TrySplitPair(str As String, ByRef component1 As String, ByRef component2 As String) As Boolean
        Dim s() As String = str.Split("/"c)
        If s.Length <> 2 Then Return False
        component1 = s(0).Trim()
        component2 = s(1).Trim()

        Return True
    End Function

    ''' <summary>
    ''' "3/12" gives 3 and 12, "3" gives 3 and 0, and "/12" gives 0 and 12. Parts that are not
    ''' UShort values, including negatives and values above 65535, stay 0.
    ''' </summary>
    Public Shared Sub ParseTrackPair(str As String, ByRef valueFirst As Integer, ByRef valueSecond As Integer)
        valueFirst = 0
        valueSecond = 0
        If str.Length = 0 Then Exit Sub

        Dim val As UShort
        Dim slash As Integer = str.IndexOf("/")
        If slash = -1 Then
            If UShort.TryParse(str, val) Then
                valueFirst = val
            End If
            Exit Sub
        End If
        If UShort.TryParse(str.Substring(0, slash), val) Then
            valueFirst = val
        End If
        If UShort.TryParse(str.Substring(slash + 1), val) Then
            valueSecond = val
        End If
    End Sub

    ''' <summary>
    ''' Values up to the first threshold are shown in K, up to the second in MB, and beyond it in
    ''' GB, rounded to one decimal in the current culture. Zero or negative gives the not-available
    ''' text.
    ''' </summary>
    Public Shared Function FormatFileSize(value As Double) As String
        If value <= 0 Then
            Return Localiser.NotAvailableText
        End If
        ' Values below 103 are raised to 103, so any positive size shows at least "0.1 K". 500
        ' gives 0.488, which rounds to "0.5 K".
        If value <= 1048050.0 Then
            Return Math.Round((If(value < 103.0, 103.0, value)) / 1024,
                1).ToString() & " K"
        End If
        ' Example: 5,000,000 divided by 1048576 is 4.77, shown as "4.8 MB".
        If value <= 1020054732.0 Then
            Return Math.Round(value / 1048576.0, 1).ToString() & " " &
                   Localiser.GetText("Main.msg.MB", "MB")
        End If

        Return Math.Round(value / 1073741824.0, 1).ToString() & " " & Localiser.GetText("Main.msg.GB", "GB")
    End Function

#End Region

#Region "Translating Text File Content"
    Public Shared Function ReadTextStream(input As Stream) As String
        ' Sizes the buffer from input.Length and reads from the current position with one Read
        ' call, so the stream must support Length.
        Dim b(CInt(input.Length) - 1) As Byte
        input.Read(b, 0, b.Length)
        Return DecodeBytes(b)
    End Function

    ''' <summary>
    ''' A byte order mark selects the encoding and is not included in the returned text. The order
    ''' of checks matters, as the FF FE branches show.
    ''' </summary>
    Public Shared Function DecodeBytes(b() As Byte) As String
        If (b.Length >= 4) AndAlso (b(0) = 0) AndAlso (b(1) = 0) AndAlso (b(2) = &HFE) AndAlso
            (b(3) = &HFF) Then
            Return Encoding.GetEncoding("utf-32BE").GetString(b, 4, b.Length - 4)
        End If

        ' FF FE 00 00 must be tested before the two-byte FF FE check below, or UTF-32
        ' little-endian text would be read as UTF-16.
        If (b.Length >= 4) AndAlso (b(0) = &HFF) AndAlso (b(1) = &HFE) AndAlso (b(2) = 0) AndAlso
            (b(3) = 0) Then
            Return Encoding.UTF32.GetString(b, 4, b.Length - 4)
        End If

        If (b.Length >= 2) AndAlso (b(0) = &HFE) AndAlso (b(1) = &HFF) Then
            Return Encoding.BigEndianUnicode.GetString(b, 2, b.Length - 2)
        End If

        If (b.Length >= 2) AndAlso (b(0) = &HFF) AndAlso (b(1) = &HFE) Then
            Return Encoding.Unicode.GetString(b, 2, b.Length - 2)
        End If

        If (b.Length >= 3) AndAlso (b(0) = &HEF) AndAlso (b(1) = &HBB) AndAlso (b(2) = &HBF) Then
            Return Encoding.UTF8.GetString(b, 3, b.Length - 3)
        End If

        If (b.Length >= 3) AndAlso (b(0) = &H2B) AndAlso (b(1) = &H2F) AndAlso (b(2) = &H76) Then
            Return Encoding.UTF7.GetString(b, 3, b.Length - 3)
        End If

        ' issue_found ends True only when at least one valid UTF-8 multi-byte sequence was seen
        ' and no invalid byte came first. Pure ASCII leaves it False.
        Dim issue_found As Boolean = False
        Dim i As Integer = 0
        ' A lead byte C2–DF, E0–EF or F0–F4 must be followed by one, two or three bytes in 80–BF.
        ' Any other high byte clears the flag and stops the scan. The loop stops four bytes before
        ' the end so b(i + 3) stays in range, and the final bytes are not examined.
        Do While i < b.Length - 4
            If b(i) <= &H7F Then
                i += 1
            ElseIf (b(i) >= &HC2) AndAlso (b(i) <= &HDF) AndAlso (b(i + 1) >= &H80) AndAlso
                (b(i + 1) < &HC0) Then
                i += 2
                issue_found = True
            ElseIf (b(i) >= &HE0) AndAlso (b(i) <= &HEF) AndAlso (b(i + 1) >= &H80) AndAlso
                (b(i + 1) < &HC0) AndAlso (b(i + 2) >= &H80) AndAlso (b(i + 2) < &HC0) Then
                i += 3
                issue_found = True
            ElseIf (b(i) >= &HF0) AndAlso (b(i) <= &HF4) AndAlso (b(i + 1) >= &H80) AndAlso
                (b(i + 1) < &HC0) AndAlso (b(i + 2) >= &H80) AndAlso (b(i + 2) < &HC0) AndAlso
                (b(i + 3) >= &H80) AndAlso (b(i + 3) < &HC0) Then
                i += 4
                issue_found = True
            Else
                issue_found = False
                Exit Do
            End If
        Loop

        ' Text that passed the UTF-8 check is decoded as UTF-8. Everything else, including plain
        ' ASCII, goes through Encoding.Default.
        Return _
            If(issue_found, Encoding.UTF8.GetString(b), Encoding.Default.GetString(b))
    End Function
#End Region

End Class
