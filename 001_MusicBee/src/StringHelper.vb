' Shared text helpers that the rest of the program calls for search, display and tag handling.
' They fold accented letters, quotes and dashes to plain forms, and split a search entry into
' words, OR groups and field filters. They also build localised count phrases, split and join
' semicolon-separated tag values, match names loosely, and decode HTML entities and raw text
' bytes. The shared constructor fills the per-ItemType prompt arrays and the folding map once, and
' every folding path, from GetCharBucket to IsSimilar, reads that map. Two thread-static
' StringBuilders serve as scratch buffers, and each method copies its result out with ToString
' before returning, so no caller ever holds a buffer. The entity table is built on the first
' DecodeHtmlEntities call.
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Every member is Shared, so the class keeps no per-instance state, only the shared tables below
''' and the per-thread buffers.
''' </summary>
Friend Class StringHelper
   Public Const MultiValueSeparatorChar As Char = ";"c
   ''' <summary>
   ''' Joining writes this two-character form, and splitting uses the single character and trims
   ''' each part, so the space added here is trimmed away again when the list is split.
   ''' </summary>
   Public Const MultiValueSeparator As String = "; "
   ''' <summary>
   ''' The folding methods only look up characters above this point, so ASCII entries in the map,
   ''' such as "A" to "a" or the straight double quote, are reached only through
   ''' GetDiacriticInsensitiveChar.
   ''' </summary>
   Private Const lastAsciiChar As Char = ChrW(&H7F)

   ''' <summary>
   ''' Parallel arrays indexed by the numeric value of an ItemType, slots 0 to 14. They hold the
   ''' translated texts for a count of zero, of one and of many (with a {0} placeholder), and the
   ''' translation key stem that GetCountPrompt extends to find extra plural forms.
   ''' </summary>
   Private Shared ReadOnly itemTypeDescriptionNone(14), itemTypeDescription1(14), itemTypeDescriptionMany(14), itemTypeKeyMany(14) As String
   ''' <summary>
   ''' Maps a marked or variant character to its plain form. The shared constructor fills it once,
   ''' and afterwards it is only read.
   ''' </summary>
   Private Shared ReadOnly diacriticCharMapping As New Dictionary(Of Char, Char)(512)
   ''' <summary>
   ''' One row per decimal place, units first, and the column is the digit, with "" for zero. The
   ''' thousands row ends at 3, which is why GetRomanNumeral stops at 3999.
   ''' </summary>
   Private Shared ReadOnly romanNumerals()() As String = {
      New String() {"", "I", "II", "III", "IV", "V", "VI", "VII", "VIII", "IX"},
      New String() {"", "X", "XX", "XXX", "XL", "L", "LX", "LXX", "LXXX", "XC"},
      New String() {"", "C", "CC", "CCC", "CD", "D", "DC", "DCC", "DCCC", "CM"},
      New String() {"", "M", "MM", "MMM"}
   }

   ''' <summary>
   ''' ThreadStatic gives each thread its own copy, starting as Nothing, so the methods create the
   ''' builder on first use on each thread and clear it on later calls. workingString serves the two
   ''' diacritic string methods, and comparableString serves GetSimilarComparableString.
   ''' </summary>
   <ThreadStatic> Private Shared workingString, comparableString As StringBuilder
#Region "Constructors"
   ''' <summary>
   ''' Runs once, before the first use of any member. The texts are read here into ReadOnly arrays,
   ''' so they reflect the translation in effect when the class is first touched.
   ''' </summary>
   Shared Sub New()
      itemTypeDescriptionNone(0) = Localisation.GetTranslation("Main.msg.Files0", "No files")
      itemTypeDescription1(0) = Localisation.GetTranslation("Main.msg.Files1", "1 file")
      itemTypeDescriptionMany(0) = Localisation.GetTranslation("Main.msg.Files9", "{0} files")
      itemTypeKeyMany(0) = "Main.msg.Files"

      itemTypeDescriptionNone(1) = Localisation.GetTranslation("Main.msg.SelFiles0", "No selected files")
      itemTypeDescription1(1) = Localisation.GetTranslation("Main.msg.SelFiles1", "1 selected file")
      itemTypeDescriptionMany(1) = Localisation.GetTranslation("Main.msg.SelFiles9", "{0} selected files")
      itemTypeKeyMany(1) = "Main.msg.SelFiles"

      itemTypeDescriptionNone(2) = Localisation.GetTranslation("Main.msg.DupFiles0", "No duplicate files")
      itemTypeDescription1(2) = Localisation.GetTranslation("Main.msg.DupFiles1", "1 duplicate file")
      itemTypeDescriptionMany(2) = Localisation.GetTranslation("Main.msg.DupFiles9", "{0} duplicate files")
      itemTypeKeyMany(2) = "Main.msg.DupFiles"

      itemTypeDescriptionNone(3) = Localisation.GetTranslation("Main.msg.NewFiles0", "No new files")
      itemTypeDescription1(3) = Localisation.GetTranslation("Main.msg.NewFiles1", "1 new file")
      itemTypeDescriptionMany(3) = Localisation.GetTranslation("Main.msg.NewFiles9", "{0} new files")
      itemTypeKeyMany(3) = "Main.msg.NewFiles"

      itemTypeDescriptionNone(4) = Localisation.GetTranslation("Main.msg.Items0", "No items")
      itemTypeDescription1(4) = Localisation.GetTranslation("Main.msg.Items1", "1 item")
      itemTypeDescriptionMany(4) = Localisation.GetTranslation("Main.msg.Items9", "{0} items")
      itemTypeKeyMany(4) = "Main.msg.Items"

      itemTypeDescriptionNone(5) = Localisation.GetTranslation("Main.msg.Albums0", "No albums")
      itemTypeDescription1(5) = Localisation.GetTranslation("Main.msg.Albums1", "1 album")
      itemTypeDescriptionMany(5) = Localisation.GetTranslation("Main.msg.Albums9", "{0} albums")
      itemTypeKeyMany(5) = "Main.msg.Albums"

      itemTypeDescriptionNone(6) = Localisation.GetTranslation("Main.msg.AlbumCov0", "No album covers updated")
      itemTypeDescription1(6) = Localisation.GetTranslation("Main.msg.AlbumCov1", "1 album cover updated")
      itemTypeDescriptionMany(6) = Localisation.GetTranslation("Main.msg.AlbumsCov9", "{0} album covers updated")
      itemTypeKeyMany(6) = "Main.msg.AlbumCov"

      itemTypeDescriptionNone(7) = Localisation.GetTranslation("Main.msg.Tracks0", "No tracks")
      itemTypeDescription1(7) = Localisation.GetTranslation("Main.msg.Tracks1", "1 track")
      itemTypeDescriptionMany(7) = Localisation.GetTranslation("Main.msg.Tracks9", "{0} tracks")
      itemTypeKeyMany(7) = "Main.msg.Tracks"

      itemTypeDescriptionNone(8) = Localisation.GetTranslation("Main.msg.Plays0", "No plays")
      itemTypeDescription1(8) = Localisation.GetTranslation("Main.msg.Plays1", "1 play")
      itemTypeDescriptionMany(8) = Localisation.GetTranslation("Main.msg.Plays9", "{0} plays")
      itemTypeKeyMany(8) = "Main.msg.Plays"

      itemTypeDescriptionNone(9) = Localisation.GetTranslation("Main.msg.Subs0", "No subscriptions")
      itemTypeDescription1(9) = Localisation.GetTranslation("Main.msg.Subs1", "1 subscription")
      itemTypeDescriptionMany(9) = Localisation.GetTranslation("Main.msg.Subs9", "{0} subscriptions")
      itemTypeKeyMany(9) = "Main.msg.Subs"

      itemTypeDescriptionNone(10) = Localisation.GetTranslation("Main.msg.Artists0", "No artists")
      itemTypeDescription1(10) = Localisation.GetTranslation("Main.msg.Artists1", "1 artist")
      itemTypeDescriptionMany(10) = Localisation.GetTranslation("Main.msg.Artists9", "{0} artists")
      itemTypeKeyMany(10) = "Main.msg.Artists"

      itemTypeDescriptionNone(11) = Localisation.GetTranslation("Main.msg.ArtistsUpd0", "No artists updated")
      itemTypeDescription1(11) = Localisation.GetTranslation("Main.msg.ArtistsUpd1", "1 artist updated")
      itemTypeDescriptionMany(11) = Localisation.GetTranslation("Main.msg.ArtistsUpd9", "{0} artists updated")
      itemTypeKeyMany(11) = "Main.msg.ArtistsUpd"

      itemTypeDescriptionNone(12) = Localisation.GetTranslation("Main.msg.Genres0", "No genres")
      itemTypeDescription1(12) = Localisation.GetTranslation("Main.msg.Genres1", "1 genre")
      itemTypeDescriptionMany(12) = Localisation.GetTranslation("Main.msg.Genres9", "{0} genres")
      itemTypeKeyMany(12) = "Main.msg.Genres"

      itemTypeDescriptionNone(13) = Localisation.GetTranslation("Main.msg.Years0", "No years")
      itemTypeDescription1(13) = Localisation.GetTranslation("Main.msg.Years1", "1 year")
      itemTypeDescriptionMany(13) = Localisation.GetTranslation("Main.msg.Years9", "{0} years")
      itemTypeKeyMany(13) = "Main.msg.Years"

      itemTypeDescriptionNone(14) = Localisation.GetTranslation("Main.msg.MoreFiles0", "No more files")
      itemTypeDescription1(14) = Localisation.GetTranslation("Main.msg.MoreFiles1", "1 more file")
      itemTypeDescriptionMany(14) = Localisation.GetTranslation("Main.msg.MoreFiles9", "{0} more files")
      itemTypeKeyMany(14) = "Main.msg.MoreFiles"

      ' Each call maps every listed character to its first argument. Capital and small accented
      ' letters both fold to the small plain letter, so folding also drops case for those letters.
      ' Dictionary.Add throws on a repeated key, so a character may appear in only one list; a
      ' repeat would make the type initialiser fail and leave the whole class unusable.
      AddDiacriticCharMapping("a"c, "A"c, "Á"c, "á"c, "À"c, "à"c, "Ă"c, "ă"c, "Ắ"c, "ắ"c, "Ằ"c, "ằ"c, "Ẵ"c, "ẵ"c, "Ẳ"c, "ẳ"c, "Â"c, "â"c, "Ấ"c, "ấ"c, "Ầ"c, "ầ"c, "Ẫ"c, "ẫ"c, "Ẩ"c, "ẩ"c, "Å"c, "å"c, "Ǻ"c, "ǻ"c, "Ä"c, "ä"c, "Ã"c, "ã"c, "Ą"c, "ą"c, "Ā"c, "ā"c, "Ả"c, "ả"c, "Ạ"c, "ạ"c, "Ặ"c, "ặ"c, "Ậ"c, "ậ"c, "Ḁ"c, "ḁ"c)
      AddDiacriticCharMapping("b"c, "B"c, "Ḃ"c, "ḃ"c, "Ḅ"c, "ḅ"c, "Ḇ"c, "ḇ"c)
      AddDiacriticCharMapping("c"c, "C"c, "Ć"c, "ć"c, "Ĉ"c, "ĉ"c, "Č"c, "č"c, "Ċ"c, "ċ"c, "Ç"c, "ç"c, "Ḉ"c, "ḉ"c)
      AddDiacriticCharMapping("d"c, "D"c, "Ď"c, "ď"c, "Ḋ"c, "ḋ"c, "Ḑ"c, "ḑ"c, "Ḍ"c, "ḍ"c, "Ḓ"c, "ḓ"c, "Ḏ"c, "ḏ"c, "Đ"c, "đ"c)
      AddDiacriticCharMapping("e"c, "E"c, "É"c, "é"c, "È"c, "è"c, "Ĕ"c, "ĕ"c, "Ê"c, "ê"c, "Ế"c, "ế"c, "Ề"c, "ề"c, "Ễ"c, "ễ"c, "Ể"c, "ể"c, "Ě"c, "ě"c, "Ë"c, "ë"c, "Ẽ"c, "ẽ"c, "Ė"c, "ė"c, "Ȩ"c, "ȩ"c, "Ḝ"c, "ḝ"c, "Ę"c, "ę"c, "Ē"c, "ē"c, "Ḗ"c, "ḗ"c, "Ḕ"c, "ḕ"c, "Ẻ"c, "ẻ"c, "Ệ"c, "ệ"c, "Ḙ"c, "ḙ"c, "Ḛ"c, "ḛ"c)
      AddDiacriticCharMapping("f"c, "F"c, "Ḟ"c, "ḟ"c)
      AddDiacriticCharMapping("g"c, "G"c, "Ğ"c, "ğ"c, "Ĝ"c, "ĝ"c, "Ǧ"c, "ǧ"c, "Ġ"c, "ġ"c, "Ģ"c, "ģ"c, "Ḡ"c, "ḡ"c, "Ǥ"c, "ǥ"c)
      AddDiacriticCharMapping("h"c, "H"c, "Ĥ"c, "ĥ"c, "Ḧ"c, "ḧ"c, "Ḣ"c, "ḣ"c, "Ḩ"c, "ḩ"c, "Ḥ"c, "ḥ"c, "Ḫ"c, "ḫ"c, "ẖ"c, "Ħ"c, "ħ"c)
      AddDiacriticCharMapping("i"c, "I"c, "Í"c, "í"c, "Ì"c, "ì"c, "Ĭ"c, "ĭ"c, "Î"c, "î"c, "Ï"c, "ï"c, "Ḯ"c, "ḯ"c, "Ĩ"c, "ĩ"c, "Į"c, "į"c, "Ī"c, "ī"c, "Ỉ"c, "ỉ"c, "Ị"c, "ị"c, "Ḭ"c, "ḭ"c, "İ"c, "ı"c)
      AddDiacriticCharMapping("j"c, "J"c, "Ĵ"c, "ĵ"c)
      AddDiacriticCharMapping("k"c, "K"c, "Ḱ"c, "ḱ"c, "Ǩ"c, "ǩ"c, "Ķ"c, "ķ"c, "Ḳ"c, "ḳ"c, "Ḵ"c, "ḵ"c)
      AddDiacriticCharMapping("l"c, "L"c, "Ĺ"c, "ĺ"c, "Ľ"c, "ľ"c, "Ļ"c, "ļ"c, "Ḷ"c, "ḷ"c, "Ḹ"c, "ḹ"c, "Ḽ"c, "ḽ"c, "Ḻ"c, "ḻ"c, "Ł"c, "ł"c, "Ŀ"c, "ŀ"c)
      AddDiacriticCharMapping("m"c, "M"c, "Ḿ"c, "ḿ"c, "Ṁ"c, "ṁ"c, "Ṃ"c, "ṃ"c)
      AddDiacriticCharMapping("n"c, "N"c, "Ń"c, "ń"c, "Ň"c, "ň"c, "Ñ"c, "ñ"c, "Ṅ"c, "ṅ"c, "Ņ"c, "ņ"c, "Ṇ"c, "ṇ"c, "Ṋ"c, "ṋ"c, "Ṉ"c, "ṉ"c)
      AddDiacriticCharMapping("o"c, "O"c, "Ó"c, "ó"c, "Ò"c, "ò"c, "Ŏ"c, "ŏ"c, "Ô"c, "ô"c, "Ố"c, "ố"c, "Ồ"c, "ồ"c, "Ỗ"c, "ỗ"c, "Ổ"c, "ổ"c, "Ö"c, "ö"c, "Ő"c, "ő"c, "Õ"c, "õ"c, "Ṍ"c, "ṍ"c, "Ṏ"c, "ṏ"c, "Ø"c, "ø"c, "Ǿ"c, "ǿ"c, "Ǫ"c, "ǫ"c, "Ō"c, "ō"c, "Ṓ"c, "ṓ"c, "Ṑ"c, "ṑ"c, "Ỏ"c, "ỏ"c, "Ơ"c, "ơ"c, "Ớ"c, "ớ"c, "Ờ"c, "ờ"c, "Ỡ"c, "ỡ"c, "Ở"c, "ở"c, "Ợ"c, "ợ"c, "Ọ"c, "ọ"c, "Ộ"c, "ộ"c)
      AddDiacriticCharMapping("p"c, "P"c, "Ṕ"c, "ṕ"c, "Ṗ"c, "ṗ"c)
      AddDiacriticCharMapping("q"c, "Q"c)
      AddDiacriticCharMapping("r"c, "R"c, "Ŕ"c, "ŕ"c, "Ř"c, "ř"c, "Ṙ"c, "ṙ"c, "Ŗ"c, "ŗ"c, "Ṛ"c, "ṛ"c, "Ṝ"c, "ṝ"c, "Ṟ"c, "ṟ"c)
      AddDiacriticCharMapping("s"c, "S"c, "Ś"c, "ś"c, "Ṥ"c, "ṥ"c, "Ŝ"c, "ŝ"c, "Š"c, "š"c, "Ṧ"c, "ṧ"c, "Ṡ"c, "ṡ"c, "ẛ"c, "Ş"c, "ş"c, "Ṣ"c, "ṣ"c, "Ṩ"c, "ṩ"c, "Ș"c, "ș"c)
      AddDiacriticCharMapping("t"c, "T"c, "Ť"c, "ť"c, "Ṫ"c, "ṫ"c, "Ţ"c, "ţ"c, "Ṭ"c, "ṭ"c, "Ț"c, "ț"c, "Ṱ"c, "ṱ"c, "Ṯ"c, "ṯ"c, "Ŧ"c, "ŧ"c)
      AddDiacriticCharMapping("u"c, "U"c, "Ú"c, "ú"c, "Ù"c, "ù"c, "Ŭ"c, "ŭ"c, "Û"c, "û"c, "Ů"c, "ů"c, "Ü"c, "ü"c, "Ű"c, "ű"c, "Ũ"c, "ũ"c, "Ṹ"c, "ṹ"c, "Ų"c, "ų"c, "Ū"c, "ū"c, "Ṻ"c, "ṻ"c, "Ủ"c, "ủ"c, "Ư"c, "ư"c, "Ứ"c, "ứ"c, "Ừ"c, "ừ"c, "Ữ"c, "ữ"c, "Ử"c, "ử"c, "Ự"c, "ự"c, "Ụ"c, "ụ"c, "Ṳ"c, "ṳ"c, "Ṷ"c, "ṷ"c, "Ṵ"c, "ṵ"c)
      AddDiacriticCharMapping("v"c, "V"c, "Ṽ"c, "ṽ"c, "Ṿ"c, "ṿ"c)
      AddDiacriticCharMapping("w"c, "W"c, "Ẃ"c, "ẃ"c, "Ẁ"c, "ẁ"c, "Ŵ"c, "ŵ"c, "Ẅ"c, "ẅ"c, "Ẇ"c, "ẇ"c, "Ẉ"c, "ẉ"c)
      AddDiacriticCharMapping("x"c, "X"c, "Ẍ"c, "ẍ"c, "Ẋ"c, "ẋ"c)
      AddDiacriticCharMapping("y"c, "Y"c, "Ý"c, "ý"c, "Ỳ"c, "ỳ"c, "Ŷ"c, "ŷ"c, "ẙ"c, "Ÿ"c, "ÿ"c, "Ỹ"c, "ỹ"c, "Ẏ"c, "ẏ"c, "Ỷ"c, "ỷ"c, "Ỵ"c, "ỵ"c)
      AddDiacriticCharMapping("z"c, "Z"c, "Ź"c, "ź"c, "Ẑ"c, "ẑ"c, "Ž"c, "ž"c, "Ż"c, "ż"c, "Ẓ"c, "ẓ"c, "Ẕ"c, "ẕ"c)
      ' Curly, modifier and full-width apostrophes and several double-quote forms all fold to the
      ' straight apostrophe.
      AddDiacriticCharMapping("'"c, "‘"c, "’"c, "ʼ"c, "ʻ"c, "Ꞌ"c, "ꞌ"c, "＇"c, """"c, "‟"c, "„"c, "〞"c, "〟"c)
      ' Dash, minus and box-drawing line characters fold to the ASCII hyphen-minus.
      AddDiacriticCharMapping("-"c, "‒"c, "–"c, "—"c, "―"c, "⁓"c, "˗"c, "‐"c, "‑"c, "⁃"c, "−"c, "⎯"c, "─"c, "➖"c)
      ' Greek vowels with a tonos fold to the small plain vowel. The Cyrillic rows below keep
      ' their case, unlike the Latin rows.
      AddDiacriticCharMapping("ε"c, "Έ"c, "έ"c)
      AddDiacriticCharMapping("υ"c, "Ύ"c, "ύ"c)
      AddDiacriticCharMapping("ι"c, "Ί"c, "ί"c)
      AddDiacriticCharMapping("ο"c, "Ό"c, "ό"c)
      AddDiacriticCharMapping("α"c, "Ά"c, "ά"c)
      AddDiacriticCharMapping("η"c, "Ή"c, "ή"c)
      AddDiacriticCharMapping("е"c, "ё"c)
      AddDiacriticCharMapping("Е"c, "Ё"c)
   End Sub
#End Region

#Region "Diacritic Marks"
   ''' <summary>
   ''' Keys are the source characters, so one call gives many sources the same target.
   ''' </summary>
   Private Shared Sub AddDiacriticCharMapping(ByVal charTo As Char, ByVal ParamArray chars() As Char)
      For Each charFrom As Char In chars
         diacriticCharMapping.Add(charFrom, charTo)
      Next charFrom
   End Sub

   ''' <summary>
   ''' Unlike the string methods, this looks up ASCII characters too, so "A" gives "a" just as "É"
   ''' gives "e". A character with no entry, such as "7", comes back unchanged.
   ''' </summary>
   Public Shared Function GetDiacriticInsensitiveChar(ByVal c As Char) As Char
      Dim charTo As Char
      If Not diacriticCharMapping.TryGetValue(c, charTo) Then Return c
      Return charTo
   End Function

   ''' <summary>
   ''' Folds value in place. The shared builder stays empty until the first mapped character, and
   ''' only then is the whole original copied in. Each mapped character is then overwritten at its
   ''' own index, which works because every mapping is one character to one. Example: "Café" reaches
   ''' "é" at index 3, the builder gets "Café", index 3 becomes "e", and value becomes "Cafe". When
   ''' nothing maps, value keeps the same string and no copy is made. Value must not be Nothing.
   ''' </summary>
   Public Shared Sub SetDiacriticInsensitiveString(ByRef value As String)
      If workingString Is Nothing Then
         workingString = New StringBuilder(256)
      Else
         workingString.Length = 0
      End If
      Dim sb As StringBuilder = workingString

      Dim c As Char
      For i As Integer = 0 To value.Length - 1
         If value(i) > lastAsciiChar AndAlso diacriticCharMapping.TryGetValue(value(i), c) Then
            If sb.Length = 0 Then sb.Append(value)
            sb(i) = c
         End If
      Next i

      ' A non-empty builder means at least one character was mapped.
      If sb.Length > 0 Then value = sb.ToString
   End Sub

   ''' <summary>
   ''' Only source is folded here, so searchForNormalised must already be folded, as ParseSearchText
   ''' does for its words when the ignore-diacritics setting is on. An all-ASCII source has nothing
   ''' to map and is searched directly. Otherwise the ASCII prefix before the first non-ASCII
   ''' character is copied as it is, and the rest is folded character by character. Example: for
   ''' source "Beyoncé" and search "beyonce", the first non-ASCII character is at 6, "Beyonc" is
   ''' copied, "é" becomes "e", and "Beyonce" contains "beyonce" ignoring case, so the result is
   ''' True.
   ''' </summary>
   Public Shared Function DiacriticInsensitiveContains(ByVal source As String, ByVal searchForNormalised As String) As Boolean
      Dim i As Integer = Array.FindIndex(Of Char)(source.ToCharArray, Function(chr As Char) chr > lastAsciiChar)
      If i >= 0 Then
         If workingString Is Nothing Then
            workingString = New StringBuilder(256)
         Else
            workingString.Length = 0
         End If
         Dim sb As StringBuilder = workingString
         sb.Append(source, 0, i)

         Dim mappedChar As Char
         For j As Integer = i To source.Length - 1
             Dim sourceChar = source(j)
             If sourceChar > lastAsciiChar AndAlso diacriticCharMapping.TryGetValue(sourceChar, mappedChar) Then
                 sb.Append(mappedChar)
             Else
                 sb.Append(sourceChar)
             End If
         Next j
         Return sb.ToString.IndexOf(searchForNormalised, StringComparison.OrdinalIgnoreCase) <> -1
      End If
      Return source.IndexOf(searchForNormalised, StringComparison.OrdinalIgnoreCase) <> -1
   End Function
#End Region

#Region "Search Text"
   ''' <summary>
   ''' Breaks a search entry into words in a fixed order. First the localised "similar:" prefix or
   ''' field prefixes are taken off. Next quoted phrases are lifted out, the rest is split on spaces
   ''' and semicolons, and OR operators are turned into orIndices. Words are folded last, when the
   ''' setting is on, into the form DiacriticInsensitiveContains expects for its search term.
   ''' textFilterFields is assigned only when a field prefix is found, so a caller must reset it.
   ''' Empty or Nothing input sets words and orIndices to Nothing.
   ''' </summary>
   Public Shared Sub ParseSearchText(ByVal textFilter As String, ByRef words() As String, ByRef orIndices() As Integer, Optional ByRef textFilterFields() As Media.TagCode = Nothing, Optional ByRef similarArtists() As String = Nothing)
      similarArtists = Nothing

      If String.IsNullOrEmpty(textFilter) Then
         words = Nothing
         orIndices = Nothing
         Return
      Else
         ' orIndices grows one slot at a time with Array.Resize, starting from this empty array.
         orIndices = New Integer(-1) {}
      End If

      ' The prefix is the translated word for "similar" plus a colon, compared ignoring case. The
      ' artist after it is trimmed, and zero or one character gives an empty list instead of a
      ' lookup.
      Dim similarityPrefix As String = Localisation.GetTranslation("Main.msg.similar", "similar") & ":"
      If textFilter.StartsWith(similarityPrefix, StringComparison.OrdinalIgnoreCase) Then
         Dim artist As String = textFilter.Substring(similarityPrefix.Length).Trim
         If artist.Length <= 1 Then
            similarArtists = New String(-1) {}
         Else
            similarArtists = Media.ArtistManager.Recommendations.GetSimilarArtists(artist, Settings.PlayerSettings.AutoDj.MinimumSimilarityRating)
         End If
      Else
         'search words like "artist:burzum", but not "happy:days"
         Dim fields As New List(Of Media.TagCode)()
         Dim fieldColon As Integer
         Dim fieldStart As Integer = 0
         While True
            fieldColon = textFilter.IndexOf(":"c, fieldStart)
            If fieldColon = -1 Then Exit While

            ' Walks back from the colon to just after the previous space, or to the start, to get
            ' the word the colon ends.
            fieldStart = fieldColon - 1
            While fieldStart >= 0 AndAlso textFilter(fieldStart) <> " "c
               fieldStart -= 1
            End While
            fieldStart += 1

            Dim field As Media.TagCode
            ' When TryParse accepts the word, the word and its colon are cut out and the search
            ' resumes at the same place. Otherwise it resumes after the colon and the text stays.
            ' Example: if "artist" is accepted, "artist:burzum live" gives one field and leaves
            ' "burzum live".
            If Media.Fields.TryParse(textFilter.Substring(fieldStart, fieldColon - fieldStart), field) Then
               fields.Add(field)
               textFilter = textFilter.Remove(fieldStart, fieldColon - fieldStart + 1)
            Else
               fieldStart = fieldColon + 1
            End If
         End While

         If fields.Count > 0 Then textFilterFields = fields.ToArray
      End If

      ' Each pair of straight double quotes is cut out, and its content is kept as one word,
      ' spaces and semicolons included, added after the plain words. An unclosed quote takes
      ' everything after it. Example: rock "pink floyd" live leaves "rock  live", which splits to
      ' rock and live, and then "pink floyd" is appended as a third word. An empty pair adds an
      ' empty word.
      Dim quotedWords As List(Of String) = Nothing
      Dim quoteStart, quoteEnd As Integer
      While True
         quoteStart = textFilter.IndexOf(""""c)
         If quoteStart = -1 Then Exit While

         quoteEnd = textFilter.IndexOf(""""c, quoteStart + 1)

         If quotedWords Is Nothing Then quotedWords = New List(Of String)()

         If quoteEnd = -1 Then
            quotedWords.Add(textFilter.Substring(quoteStart + 1, textFilter.Length - quoteStart - 1))
            textFilter = textFilter.Remove(quoteStart, textFilter.Length - quoteStart)
            Exit While
         Else
            quotedWords.Add(textFilter.Substring(quoteStart + 1, quoteEnd - quoteStart - 1))
            textFilter = textFilter.Remove(quoteStart, quoteEnd - quoteStart + 1)
         End If
      End While

      ' RemoveEmptyEntries drops the empty pieces left by double spaces or by the gaps where
      ' quotes and field prefixes were cut out.
      words = textFilter.Split({" "c, ";"c}, StringSplitOptions.RemoveEmptyEntries)

      If quotedWords IsNot Nothing Then
         Dim wordIndex = words.Length
         Array.Resize(words, wordIndex + quotedWords.Count)
         For i As Integer = 0 To quotedWords.Count - 1
            words(wordIndex + i) = quotedWords(i)
         Next i
      End If

' Each change to words jumps back here and rescans from the start, because the indexes after the
' change have moved. Every jump removes an OR word or at least one "+", so the loop ends. A
' standalone OR word or "+" between two words is removed, and k, the index of the word before it,
' is recorded. Example: "a or b c" becomes a, b, c with orIndices 0, and the final entry 2 is
' added later.
Rescan:
      For i As Integer = 0 To words.Length - 1
         If String.Compare(words(i), Localisation.OrValue, StringComparison.OrdinalIgnoreCase) = 0 OrElse words(i) = "+" Then
            If i > 0 AndAlso i < words.Length - 1 Then
               For j As Integer = i To words.Length - 2
                  words(j) = words(j + 1)
               Next j
               Array.Resize(words, words.Length - 1)
               Array.Resize(orIndices, orIndices.Length + 1)
               orIndices(orIndices.Length - 1) = i - 1

               GoTo Rescan
            ElseIf i > 0 AndAlso words(i) = "+" Then
               Array.Resize(words, words.Length - 1)
               GoTo Rescan
            End If
         ElseIf words(i).IndexOf("+"c) <> -1 Then
            Dim splittedWords As String() = words(i).Split({"+"c}, StringSplitOptions.RemoveEmptyEntries)
            If splittedWords.Length > 0 Then
               Array.Resize(words, words.Length + splittedWords.Length - 1)
               ' Shifts from the end backwards, so no word is overwritten before it has moved.
               For j As Integer = words.Length - 1 To i + splittedWords.Length Step -1
                  words(j) = words(j - splittedWords.Length + 1)
               Next j

               ' orIndex is one below the first new slot, so orIndex + j, for j from 1, writes the
               ' new slots in order after the existing entries.
               Dim orIndex As Integer = orIndices.Length - 1
               Array.Resize(orIndices, orIndices.Length + splittedWords.Length - 1)

               For j As Integer = 0 To splittedWords.Length - 1
                  words(i + j) = splittedWords(j)
                  If j > 0 Then orIndices(orIndex + j) = i + j - 1
               Next j

               GoTo Rescan
            End If
         End If
      Next i

      ' The last word's index always closes the list. When no words are left, as for an entry of
      ' only spaces, this entry is -1.
      Array.Resize(orIndices, orIndices.Length + 1)
      orIndices(orIndices.Length - 1) = words.Length - 1

      ' Folding runs after splitting, so quoted phrases and split pieces are folded the same way
      ' as plain words.
      If Settings.GuiSettings.Search.IgnoreDiacriticMarks Then
         For i As Integer = words.Length - 1 To 0 Step -1
            SetDiacriticInsensitiveString(words(i))
         Next i
      End If
   End Sub
#End Region

#Region "Base64"
   ''' <summary>
   ''' Cuts trailing characters before decoding. The loop looks back from the end for the last
   ''' letter, digit, "+", "/" or "=", and the text is cut just after it. Then, if an "=" stands
   ''' before the end, everything after the last "=" is cut too. Example: "abcd==" followed by CR,
   ''' LF and a NUL becomes "abcd==". Char.IsLetterOrDigit accepts non-ASCII letters as well.
   ''' Convert.FromBase64String still throws FormatException on text that isn't valid Base64.
   ''' </summary>
   Public Shared Function FromBase64String(ByVal value As String) As Byte()
      For i As Integer = value.Length - 1 To 1 Step -1
         Dim chr As Char = value(i)
         If Char.IsLetterOrDigit(chr) OrElse chr = "+"c OrElse chr = "/"c OrElse chr = "="c Then
            If i < value.Length - 1 Then value = value.Substring(0, i + 1)
            ' The loop variable is reused here only to hold the last "=" position. The Exit For
            ' right after means it no longer drives the loop.
            i = value.LastIndexOf("="c)
            If i <> -1 AndAlso i < value.Length - 1 Then value = value.Substring(0, i + 1)
            Exit For
         End If
      Next i

      Return Convert.FromBase64String(value)
   End Function
#End Region

#Region "Framework hash"
   ''' <summary>
   ''' The hash code the .NET Framework gives a string in a 32-bit process (String.GetHashCode,
   ''' and so StringComparer.Ordinal), which ids hashed there are stored as (a skin file's element
   ''' ids); the runtime's own string hash may differ. Two lanes each take one 32-bit word in
   ''' turn: two characters, the first in the low half, with the string's closing NUL filling an
   ''' odd last word.
   ''' </summary>
   Public Shared Function GetFrameworkStringHashCode(ByVal value As String) As Integer
      ' Both lanes start from the same seed. Each mixing step is widened with CLng, so shifts and
      ' sums that pass 32 bits can't overflow Integer arithmetic, and ToInt32Bits then keeps the
      ' low 32 bits.
      Dim hash1 As Integer = (5381 << 16) + 5381
      Dim hash2 As Integer = hash1
      ' word(i) packs value(i) into the low 16 bits and value(i + 1) into the high 16, or 0 there
      ' when i is the last index.
      Dim word = Function(i As Integer) CLng(AscW(value(i))) Or If(i + 1 < value.Length, CLng(AscW(value(i + 1))) << 16, 0L)
      ' Each pass consumes four characters, two per lane, and hash2 moves only when its pair has
      ' at least one character. Example: "ab" runs one pass, hash1 mixes "a" and "b", and hash2
      ' keeps the seed because index 2 is past the end.
      For i As Integer = 0 To value.Length - 1 Step 4
         ' hash1 >> 27 shifts the signed Integer arithmetically, so the sign bit is copied in from
         ' the left.
         hash1 = ToInt32Bits(((CLng(hash1) << 5) + hash1 + (hash1 >> 27)) Xor word(i))
         If i + 2 < value.Length Then hash2 = ToInt32Bits(((CLng(hash2) << 5) + hash2 + (hash2 >> 27)) Xor word(i + 2))
      Next i
      ' hash2 times the multiplier stays under 2^31 times about 1.6 billion, which fits in a Long,
      ' so only the final ToInt32Bits wraps.
      Return ToInt32Bits(hash1 + CLng(hash2) * 1566083941L)
   End Function

   ''' <summary>The low 32 bits of value as a signed integer, as 32-bit arithmetic wraps around.</summary>
   Private Shared Function ToInt32Bits(ByVal value As Long) As Integer
      ' Masks to the low 32 bits and subtracts 2^32 when bit 31 is set. Example: 2147483648 gives
      ' -2147483648, and -1 masks to 4294967295 and comes back as -1.
      Return CInt((value And &HFFFFFFFFL) - If((value And &H80000000L) = 0, 0L, &H100000000L))
   End Function
#End Region

#Region "Display"
   ''' <summary>
   ''' Returns "#" for an empty value, or for a first character that folds to a non-letter.
   ''' Otherwise it returns the folded letter in upper case. Example: "Éclair" folds "É" to "e" and
   ''' gives "E", while "1999" gives "#". A letter with no map entry, such as a Cyrillic one, passes
   ''' through upper-cased.
   ''' </summary>
   Public Shared Function GetCharBucket(ByVal value As String) As Char
      If value.Length = 0 Then Return "#"c
      Dim c As Char = GetDiacriticInsensitiveChar(value(0))
      If Not Char.IsLetter(c) Then Return "#"c
      Return Char.ToUpper(c)
   End Function

   ''' <summary>
   ''' Values over 25 characters are cut to 22 plus "...", 25 in all. Ampersands are doubled
   ''' afterwards, so a single "&amp;" shows as itself in a toolbar or menu instead of marking an
   ''' access key. The doubling can make the result longer than 25 characters.
   ''' </summary>
   Public Shared Function GetToolbarText(ByVal value As String) As String
      If String.IsNullOrEmpty(value) Then Return Localisation.UnknownValue
      Return (If(value.Length <= 25, value, value.Substring(0, 22) & "...")).Replace("&", "&&")
   End Function

   ''' <summary>
   ''' Values 0 to 5 match the first numeric case and come back as they are, so 0 gives "0". Exact
   ''' multiples of 20 up to 100 become whole numbers, for example 60 gives "3". Anything else above
   ''' 5 is divided by 20 with one decimal, for example 50 gives "2.5", with the decimal separator
   ''' of the current culture. Negatives give "".
   ''' </summary>
   Public Shared Function GetRating1To5String(ByVal rating As Integer) As String
      Select Case rating
         Case Is < 0 : Return ""
         Case Is <= 5 : Return rating.ToString()
         Case 20, 40, 60, 80, 100 : Return (rating \ 20).ToString()
         Case Else : Return (rating / 20).ToString("0.0")
      End Select
   End Function

   ''' <summary>
   ''' Zero and one use their own texts. For more, when Localisation.IsLocalised is False the
   ''' generic many text is formatted directly. Otherwise a form is chosen from the last digits: 11
   ''' to 14 take the "9:059" key, a last digit of 1 takes "9:1", 2 to 4 take "9:24", and 0 or 5 to
   ''' 9 take "9:059". Each lookup passes the generic many text as its second argument. Examples: 21
   ''' uses "9:1", 22 uses "9:24", and 12 and 25 use "9:059". A negative count gives a negative last
   ''' digit, matches no case and keeps the generic text.
   ''' </summary>
   Public Shared Function GetCountPrompt(ByVal itemType As ItemType, ByVal count As Integer) As String
      Select Case count
         Case 0 : Return itemTypeDescriptionNone(itemType)
         Case 1 : Return itemTypeDescription1(itemType)
         Case Else
            If Not Localisation.IsLocalised Then Return String.Format(itemTypeDescriptionMany(itemType), count.ToString("#,##0"))
            Dim pluralDigit As Integer
            Dim n As Integer = count Mod 100
            If n >= 11 AndAlso n <= 14 Then pluralDigit = 0 Else pluralDigit = count Mod 10
            Dim sourceStr As String = itemTypeDescriptionMany(itemType)
            Select Case pluralDigit
               Case 0, 5, 6, 7, 8, 9 : sourceStr = Localisation.GetTranslation(itemTypeKeyMany(itemType) & "9:059", sourceStr)
               Case 1 : sourceStr = Localisation.GetTranslation(itemTypeKeyMany(itemType) & "9:1", sourceStr)
               Case 2, 3, 4 : sourceStr = Localisation.GetTranslation(itemTypeKeyMany(itemType) & "9:24", sourceStr)
            End Select
            ' "#,##0" groups thousands with the current culture's separator, for example 1234 as
            ' "1,234" under an English culture.
            Return String.Format(sourceStr, count.ToString("#,##0"))
      End Select
   End Function

   ''' <summary>
   ''' For one, the digit is stripped from the single text, so "1 file" gives "file". Every "1"
   ''' character is removed, not just the count. Other counts go through GetCountPrompt.
   ''' </summary>
   Public Shared Function GetCountPromptExcludeOne(ByVal itemType As ItemType, ByVal count As Integer) As String
      If count = 1 Then Return itemTypeDescription1(itemType).Replace("1", "").Trim()
      Return GetCountPrompt(itemType, count)
   End Function

   ''' <summary>
   ''' The count is inserted without thousands grouping, unlike GetCountPrompt.
   ''' </summary>
   Public Shared Function GetFilesUpdatedCount(ByVal count As Integer) As String
      If count = 1 Then
         Return Localisation.GetTranslation("Tag.msg.1fhbu", "1 file has been updated")
      Else
         Return String.Format(Localisation.GetTranslation("Tag.msg.fhbu", "{0} files have been updated"), count)
      End If
   End Function

   ''' <summary>
   ''' Builds a phrase from up to three parts in the order added, updated, removed, joined by ", ".
   ''' The added part appears for any count other than zero, the other two only for counts above
   ''' zero, and all zero gives "". Example with English texts: 2, 0, 1 gives "2 files added, 1 file
   ''' removed".
   ''' </summary>
   Public Shared Function GetFileChangesCount(ByVal addedFileCount As Integer, ByVal updatedFileCount As Integer, ByVal deletedFileCount As Integer) As String
      Dim s As String = String.Empty
      If addedFileCount = 0 Then
         s = ""
      Else
         s = String.Format(Localisation.GetTranslation("Main.msg.0ad", "{0} added"), GetCountPrompt(ItemType.File, addedFileCount))
      End If

      If updatedFileCount > 0 Then s &= (If(s.Length = 0, "", ", ")) & String.Format(Localisation.GetTranslation("Main.msg.0up", "{0} updated"), GetCountPrompt(ItemType.File, updatedFileCount))
      If deletedFileCount > 0 Then s &= (If(s.Length = 0, "", ", ")) & String.Format(Localisation.GetTranslation("Main.msg.0re", "{0} removed"), GetCountPrompt(ItemType.File, deletedFileCount))

      Return s
   End Function

   ''' <summary>
   ''' Returns the noun without its number. For one, the "1" is removed from the single text;
   ''' otherwise the {0} placeholder is removed from the many text, so zero also gets the plural.
   ''' Example: 1 gives "file", and 3 gives "files".
   ''' </summary>
   Public Shared Function GetPlural(ByVal itemType As ItemType, ByVal count As Integer) As String
      If count = 1 Then
         Return itemTypeDescription1(itemType).Replace("1", "").Trim()
      Else
         Return itemTypeDescriptionMany(itemType).Replace("{0}", "").Trim()
      End If
   End Function

   ''' <summary>
   ''' YearOnly is shown under the display title of Year.
   ''' </summary>
   Public Shared Function GetUnknownText(ByVal field As Media.TagCode) As String
      Return String.Format(Localisation.GetTranslation("Main.msg.Unkn{0", "Unknown {0}"), Media.Fields.GetDisplayTitle(If(field = Media.TagCode.YearOnly, Media.TagCode.Year, field)))
   End Function

   ''' <summary>
   ''' Parses the text as a UShort. Text that doesn't parse, including negatives and letters, is
   ''' returned unchanged, so "IV" stays "IV" and "-3" stays "-3". "12" gives "XII", while "5000"
   ''' parses but gives "" from the range check of the Integer overload.
   ''' </summary>
   Public Shared Function GetRomanNumeral(ByVal value As String) As String
      If String.IsNullOrEmpty(value) Then Return ""
      Dim i As UShort
      If Not UShort.TryParse(value, i) Then Return value

      Return GetRomanNumeral(CInt(i))
   End Function

   ''' <summary>
   ''' Walks the places from thousands down. At each place the digit is value \ n, and its numeral
   ''' comes from that row. Example: 1994 gives M (994 left), CM (94 left), XC (4 left) and IV, so
   ''' "MCMXCIV". A zero digit skips its place. 10 ^ digitPlace is a Double, which converts back
   ''' exactly for these four powers.
   ''' </summary>
   Public Shared Function GetRomanNumeral(ByVal value As Integer) As String
      If (value <= 0 OrElse value > 3999) Then Return ""

      Dim sb As New StringBuilder(16)
      Dim i, n As Integer
      For digitPlace As Integer = romanNumerals.Length - 1 To 0 Step -1
         n = CInt(10 ^ digitPlace)
         If value >= n Then
            i = value \ n
            value -= i * n
            sb.Append(romanNumerals(digitPlace)(i))
         End If
      Next digitPlace

      Return sb.ToString
   End Function
#End Region

#Region "Comparing Values"
   ''' <summary>
   ''' True when value occurs in text; with ignoreCase letters compare without their case. Nothing
   ''' contains nothing.
   ''' </summary>
   Public Shared Function Contains(ByVal text As String, ByVal value As String, ByVal ignoreCase As Boolean) As Boolean
      If text Is Nothing OrElse value Is Nothing Then Return False
      Return text.IndexOf(value, If(ignoreCase, StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal)) <> -1
   End Function

   ''' <summary>
   ''' Returns the first match from startIndex that starts at the text start or after a separator or
   ''' punctuation character, and ends at the text end or before one. Char.IsSeparator covers
   ''' space-like characters but not tab or newline, so those don't bound a word. After a rejected
   ''' match the search resumes one past its end. Example: in "Sandy and", "and" at 1 is rejected
   ''' because "S" precedes it, and the search from 5 finds it at 6.
   ''' </summary>
   Public Shared Function IndexOfWord(ByVal text As String, ByVal word As String, ByVal startIndex As Integer, ByVal comparison As StringComparison) As Integer
      If text Is Nothing Then Return -1
      Dim i, j As Integer
      Do
         i = text.IndexOf(word, startIndex, comparison)
         If i = -1 Then Return -1
         j = i + word.Length

         If (i = 0 OrElse Char.IsSeparator(text(i - 1)) OrElse Char.IsPunctuation(text(i - 1))) AndAlso
            (j = text.Length OrElse Char.IsSeparator(text(j)) OrElse Char.IsPunctuation(text(j))) Then Return i

         startIndex = j + 1
      Loop While startIndex < text.Length

      Return -1
   End Function

   ''' <summary>
   ''' Checks that word stands at index, bounded by plain spaces or by the string ends. Only the
   ''' characters after the first are compared, lower-cased, because callers reach here only after
   ''' the first character has mapped to the first letter of word; word must therefore be lower
   ''' case. The raw character before index is tested, not its mapping, so unlike IndexOfWord,
   ''' "(the" is not a word.
   ''' </summary>
   Private Shared Function IsWord(ByVal str As String, ByVal index As Integer, ByVal word As String) As Boolean
      If index > 0 AndAlso str(index - 1) <> " "c Then Return False
      If index + word.Length > str.Length Then Return False
      If index + word.Length < str.Length AndAlso str.Chars(index + word.Length) <> " "c Then Return False
      For i As Integer = 1 To word.Length - 1
         If Char.ToLower(str(index + i)) <> word(i) Then Return False
      Next i
      Return True
   End Function

   ''' <summary>
   ''' Walks both strings in step after the GetSimilarCharMapping mapping. Spaces are skipped on
   ''' both sides, a standalone "and" counts as "&amp;", and a standalone "the" is dropped. Example:
   ''' for "The Beatles" and "beatles", "The" is skipped with its space and the rest matches letter
   ''' for letter, so the result is True; likewise "Simon &amp; Garfunkel" matches "Simon and
   ''' Garfunkel". When either string is empty or Nothing, the result is strA = strB, and VB treats
   ''' Nothing and "" as equal there.
   ''' </summary>
   Public Shared Function IsSimilar(ByVal strA As String, ByVal strB As String) As Boolean
      If String.IsNullOrEmpty(strA) OrElse String.IsNullOrEmpty(strB) Then Return strA = strB
      Dim a, b As Integer
      Dim aChr, bChr As Char
      While True
         If a < strA.Length Then
            aChr = GetSimilarCharMapping(strA(a))
            If aChr = "a"c Then
               If IsWord(strA, a, "and") Then
                  ' Moves to the last letter of the word; the shared a += 1 after the comparison
                  ' then steps past it.
                  a += 2
                  aChr = "&"c
               End If
            ElseIf aChr = "t"c AndAlso IsWord(strA, a, "the") Then
               a += 2
               aChr = " "c
            End If

            If aChr = " "c Then
               a += 1
               Continue While
            End If
         End If

         While b < strB.Length
            bChr = GetSimilarCharMapping(strB(b))
            If bChr = "a"c Then
               If Not IsWord(strB, b, "and") Then Exit While
               b += 2
               bChr = "&"c
               Exit While
            End If

            If bChr = "t"c AndAlso IsWord(strB, b, "the") Then
               b += 2
               bChr = " "c
            End If

            If bChr <> " "c Then Exit While
            b += 1
         End While

         ' One string running out first means a mismatch. Both running out together means every
         ' compared character matched.
         If a >= strA.Length OrElse b >= strB.Length Then Return a >= strA.Length AndAlso b >= strB.Length
         If aChr <> bChr Then Return False

         a += 1
         b += 1
      End While
   End Function

   ''' <summary>
   ''' Flattens value into one string by the same rules as IsSimilar: characters are mapped, a
   ''' standalone "and" becomes "&amp;", a standalone "the" is dropped, and every space is removed.
   ''' Example: "The Rolling Stones" gives "rollingstones", and "Simon and Garfunkel" gives
   ''' "simon&amp;garfunkel". Nothing gives Nothing.
   ''' </summary>
   Public Shared Function GetSimilarComparableString(ByVal value As String) As String
      If value Is Nothing Then Return Nothing
      If comparableString Is Nothing Then
         comparableString = New StringBuilder(256)
      Else
         comparableString.Length = 0
      End If
      Dim sb As StringBuilder = comparableString

      Dim i As Integer = 0
      While i < value.Length
         Dim chr As Char = GetSimilarCharMapping(value(i))
         If chr = "a"c Then
            If IsWord(value, i, "and") Then
               i += 2
               chr = "&"c
            End If
         ElseIf chr = "t"c AndAlso IsWord(value, i, "the") Then
            i += 2
            chr = " "c
         End If

         ' A space is skipped unless it is the last character. That last one is appended and then
         ' trimmed off after the loop.
         If chr = " "c Then
            i += 1
            If i < value.Length Then Continue While
         End If

         sb.Append(chr)
         i += 1
      End While

      If sb.Length > 0 AndAlso sb(sb.Length - 1) = " "c Then sb.Length -= 1

      Return sb.ToString
   End Function

   ''' <summary>
   ''' Punctuation is tested before the map, so characters the framework counts as punctuation, such
   ''' as dashes and curly quotes, become spaces here and their map entries go unused on this path.
   ''' "&amp;" is kept so that it can match "and". ASCII letters reach Char.ToLower rather than the
   ''' map.
   ''' </summary>
   Private Shared Function GetSimilarCharMapping(ByVal sourceChar As Char) As Char
      If Char.IsPunctuation(sourceChar) Then
         Return If(sourceChar = "&"c, "&"c, " "c)
      End If

      Dim similarChar As Char
      If sourceChar > lastAsciiChar AndAlso diacriticCharMapping.TryGetValue(sourceChar, similarChar) Then
         Return similarChar
      End If

      Return Char.ToLower(sourceChar)
   End Function

   ''' <summary>
   ''' Compares ignoring case with ordinal rules. endIndex is the last index checked, inclusive, so
   ''' endIndex 1 looks at values(0) and values(1) only.
   ''' </summary>
   Public Shared Function IsInList(ByVal values() As String, ByVal value As String, Optional ByVal endIndex As Integer = Integer.MaxValue) As Boolean
      For i As Integer = 0 To values.Length - 1
         If i > endIndex Then Return False
         If String.Compare(values(i), value, StringComparison.OrdinalIgnoreCase) = 0 Then Return True
      Next i
      Return False
   End Function

   ''' <summary>
   ''' Adds value unless a case-insensitive ordinal match is already present, so the first spelling
   ''' seen is kept.
   ''' </summary>
   Public Shared Sub AddToList(ByVal list As List(Of String), ByVal value As String)
      For i As Integer = 0 To list.Count - 1
         If String.Compare(list(i), value, StringComparison.OrdinalIgnoreCase) = 0 Then Exit Sub
      Next i
      list.Add(value)
   End Sub

   ''' <summary>
   ''' Each value is trimmed before the duplicate check and the add.
   ''' </summary>
   Public Shared Sub AddToList(ByVal list As List(Of String), ByVal values As IEnumerable(Of String))
      For Each value As String In values
         AddToList(list, value.Trim)
      Next value
   End Sub

   ''' <summary>
   ''' Without a separator no trimming happens: "" gives an empty array, and " a " comes back as
   ''' itself in one slot. With a separator, the parts are trimmed and empty ones are dropped.
   ''' </summary>
   Public Shared Function GetSplitValues(ByVal value As String) As String()
      If value.IndexOf(MultiValueSeparatorChar) = -1 Then
         If value.Length = 0 Then Return New String(-1) {}
         Return {value}
      End If

      Return ExecuteGetSplitValues(value)
   End Function

   ''' <summary>
   ''' Returns Nothing, rather than a one-element array, when no separator is present.
   ''' </summary>
   Public Shared Function TryGetSplitValues(ByVal value As String) As String()
      If value.IndexOf(MultiValueSeparatorChar) = -1 Then
         Return Nothing
      End If

      Return ExecuteGetSplitValues(value)
   End Function

   ''' <summary>
   ''' The split drops zero-length parts, but parts of spaces only survive it. So each part is
   ''' trimmed, and those that end up empty are removed in a second pass. Example: "rock; ;pop"
   ''' splits to "rock", " ", "pop", trims to "rock", "", "pop", and returns "rock", "pop". When
   ''' every part is empty the result is an empty array.
   ''' </summary>
   Private Shared Function ExecuteGetSplitValues(ByVal value As String) As String()
      Dim values() As String = value.Split({MultiValueSeparatorChar}, StringSplitOptions.RemoveEmptyEntries)

      Dim e As String
      Dim emptyValues As List(Of Integer) = Nothing
      For i As Integer = 0 To values.Length - 1
         e = values(i).Trim
         values(i) = e
         If e.Length = 0 Then
            If emptyValues Is Nothing Then emptyValues = New List(Of Integer)
            emptyValues.Add(i)
         End If
      Next i

      If emptyValues IsNot Nothing Then
         If emptyValues.Count = values.Length Then Return New String(-1) {}
         Dim newValues(values.Length - emptyValues.Count - 1) As String
         Dim index As Integer = 0
         For i As Integer = 0 To values.Length - 1
            If Not emptyValues.Contains(i) Then
               newValues(index) = values(i)
               index += 1
            End If
         Next i
         Return newValues
      End If
      Return values
   End Function

   ''' <summary>
   ''' A case-insensitive substring test first rules out lists that can't contain value. Only then
   ''' is the list split and each element compared whole. Example: "Rock; Pop" with "Roc" passes the
   ''' first test, but no element equals it, so the result is False. Both tests use the current
   ''' culture, unlike the ordinal helpers.
   ''' </summary>
   Public Shared Function IsInMultiValueList(ByVal list As String, ByVal value As String) As Boolean
      If list.IndexOf(value, StringComparison.CurrentCultureIgnoreCase) <> -1 Then
         Dim values() As String = GetSplitValues(list)
         For i As Integer = 0 To values.Length - 1
            If String.Compare(values(i), value, StringComparison.CurrentCultureIgnoreCase) = 0 Then Return True
         Next i
      End If
      Return False
   End Function

   ''' <summary>
   ''' Removes case-insensitive duplicates, keeping the first spelling and the original order. Lists
   ''' of zero or one element are copied straight to an array.
   ''' </summary>
   Public Shared Function GetUniqueValues(ByVal values As List(Of String)) As String()
      If values Is Nothing Then Return Nothing
      If values.Count <= 1 Then Return values.ToArray
      Dim hash As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
      Dim result As New List(Of String)
      For i As Integer = 0 To values.Count - 1
         If hash.Add(values(i)) Then result.Add(values(i))
      Next i
      Return result.ToArray
   End Function

   ''' <summary>
   ''' A Char parameter defaulting to Nothing holds ChrW(0), so without a delimiter the values are
   ''' joined by NUL characters. Example: {"a", "b"} gives "a", a NUL, then "b".
   ''' </summary>
   Public Shared Function GetCombinedValue(ByVal values() As String, Optional ByVal delimiter As Char = Nothing) As String
      If values Is Nothing OrElse values.Length = 0 Then Return ""

      Dim combinedValue As String = values(0)
      For i As Integer = 1 To values.Length - 1
         combinedValue &= delimiter & values(i)
      Next i

      Return combinedValue
   End Function

   ''' <summary>
   ''' Joins with MultiValueSeparator, so {"a", "b"} gives "a; b". values must not be Nothing.
   ''' </summary>
   Public Shared Function GetCombinedValue(ByVal values() As String, ByVal formated As Boolean) As String
      If values.Length = 0 Then Return ""

      Dim combinedValue As String = values(0)
      For i As Integer = 1 To values.Length - 1
         combinedValue &= MultiValueSeparator & values(i)
      Next i

      Return combinedValue
   End Function

   ''' <summary>
   ''' At most limit values are joined, but the first is always included, even for a limit of 0 or
   ''' less. Example: {"a", "b", "c"} with limit 2 gives "a; b" when formated is True, and the first
   ''' two separated by a NUL otherwise.
   ''' </summary>
   Public Shared Function GetCombinedValue(ByVal values() As String, ByVal formated As Boolean, ByVal limit As Integer) As String
      If values.Length = 0 Then Return ""

      Dim combinedValue As String = values(0)
      For i As Integer = 1 To values.Length - 1
         If i >= limit Then Exit For
         combinedValue &= If(formated, MultiValueSeparator, vbNullChar) & values(i)
      Next i

      Return combinedValue
   End Function

   ''' <summary>
   ''' Keeps the first non-empty piece before any featuring or versus marker, bracket or semicolon.
   ''' It then turns " &amp; " into " and " and trims trailing spaces. Example: "Simon &amp;
   ''' Garfunkel (Live)" gives "Simon and Garfunkel". The markers match case-sensitively, only in
   ''' the spellings listed. Because empty pieces are dropped, "(Live)" gives "Live)", and when
   ''' nothing is left the input comes back unchanged.
   ''' </summary>
   Public Shared Function GetSearchArtist(ByVal artist As String) As String
      Dim artists() As String = artist.Split({" f ", " f. ", " F. ", " ft ", " Ft ", " ft.", " Ft.", " feat ", " Feat ", " feat.", " Feat.", " v.", " V.", " vs ", " Vs ", " vs.", " Vs.", "(", "[", ";"}, StringSplitOptions.RemoveEmptyEntries)
      If artists.Length = 0 Then Return artist
      Return artists(0).Replace(" & ", " and ").TrimEnd()
   End Function

   ''' <summary>
   ''' Turns "Beatles, The" into "The Beatles". Only exactly two non-empty comma parts are swapped;
   ''' no comma, one part or three parts give Nothing, so callers must test for it.
   ''' </summary>
   Public Shared Function GetSwappedTitle(ByVal value As String) As String
      If value.IndexOf(","c) <> -1 Then
         Dim values() As String = value.Split({","c}, StringSplitOptions.RemoveEmptyEntries)
         If values.Length = 2 Then
            Return values(1).TrimStart() & " " & values(0).TrimEnd()
         End If
      End If

      Return Nothing
   End Function
#End Region

#Region "HTML, CSS, XML and Specialchars"
   ''' <summary>
   ''' Maps entity text to its character. It is filled on the first DecodeHtmlEntities call and
   ''' reused after that.
   ''' </summary>
   Private Shared htmlEntities As Dictionary(Of String, Char)

   ''' <summary>
   ''' "&lt;.*?&gt;" removes each tag up to its first "&gt;". "." doesn't match a newline, so a tag
   ''' broken across lines is left in place.
   ''' </summary>
   Public Shared Function DecodeHtml(ByVal value As String) As String
      ' Tags are stripped before entities are decoded, so "&lt;b&gt;" survives as the text
      ' "<b>".
      Return DecodeHtmlEntities(Regex.Replace(value, "<.*?>", "").Replace(ChrW(&H92), "'"c))
   End Function

   Public Shared Function DecodeHtmlEntities(ByVal text As String) As String
      If htmlEntities Is Nothing Then
         htmlEntities = New Dictionary(Of String, Char)(StringComparer.Ordinal)
         Dim c As Char
         Dim isEntity As Boolean = False
         ' The list alternates a character and its entity. isEntity flips on every item, so each
         ' entity is stored under the character read just before it. Keys are case-sensitive.
         For Each entry As String In {"'", "&apos;", """", "&quot;", ">", "&gt;", "<", "&lt;", "&", "&amp;", "«", "&laquo;", "»", "&raquo;", " ", "&nbsp;", "·", "&middot;", "À", "&Agrave;", "Á", "&Aacute;", "Â", "&Acirc;", "Ã", "&Atilde;", "Ä", "&Auml;", "Å", "&Aring;", "Æ", "&AElig;", "Ç", "&Ccedil;", "È", "&Egrave;", "É", "&Eacute;", "Ê", "&Ecirc;", "Ë", "&Euml;", "Ì", "&Igrave;", "Í", "&Iacute;", "Î", "&Icirc;", "Ï", "&Iuml;", "Ð", "&ETH;", "Ñ", "&Ntilde;", "Ò", "&Ograve;", "Ó", "&Oacute;", "Ô", "&Ocirc;", "Õ", "&Otilde;", "Ö", "&Ouml;", "Ø", "&Oslash;", "Ù", "&Ugrave;", "Ú", "&Uacute;", "Û", "&Ucirc;", "Ü", "&Uuml;", "Ý", "&Yacute;", "Þ", "&THORN;", "ß", "&szlig;", "à", "&agrave;", "á", "&aacute;", "â", "&acirc;", "ã", "&atilde;", "ä", "&auml;", "å", "&aring;", "æ", "&aelig;", "ç", "&ccedil;", "è", "&egrave;", "é", "&eacute;", "ê", "&ecirc;", "ë", "&euml;", "ì", "&igrave;", "í", "&iacute;", "î", "&icirc;", "ï", "&iuml;", "ð", "&eth;", "ñ", "&ntilde;", "ò", "&ograve;", "ó", "&oacute;", "ô", "&ocirc;", "õ", "&otilde;", "ö", "&ouml;", "ø", "&oslash;", "ù", "&ugrave;", "ú", "&uacute;", "û", "&ucirc;", "ü", "&uuml;", "ý", "&yacute;", "þ", "&thorn;", "ÿ", "&yuml;", "-", "&#8211;", "-", "&#8212;", "'", "&#x27;", "'", "&#8217;", """", "&#x22;", """", "&#8220;", """", "&#8221;"}
            If isEntity Then
               htmlEntities.Add(entry, c)
            Else
               c = entry(0)
            End If
            isEntity = Not isEntity
         Next entry
      End If

      Dim i As Integer = 0
      While True
         i = text.IndexOf("&"c, i)
         If i = -1 Then Exit While
         Dim semicolonIndex As Integer = text.IndexOf(";"c, i)
         If semicolonIndex = -1 Then Exit While

         Dim entityValue As String = text.Substring(i, semicolonIndex - i + 1)
         ' Candidates over 8 characters, "&" and ";" included, are skipped. This leaves room
         ' for at most five digits in a numeric entity; a code ChrW can't take (over 65535) is
         ' passed over.
         If entityValue.Length > 8 Then
            i += 1
            Continue While
         End If

         Dim entityCharCode As Integer
         Dim entityChar As Char
         If htmlEntities.TryGetValue(entityValue, entityChar) Then
            i = 0
            text = text.Replace(entityValue, entityChar)
         ElseIf entityValue.Length >= 5 AndAlso Integer.TryParse(entityValue.Substring(2, entityValue.Length - 3), entityCharCode) Then
            i = 0
            Try
               text = text.Replace(entityValue, ChrW(entityCharCode))
            Catch
               i = semicolonIndex
            End Try
         Else
            i += 1
         End If
      End While

      i = 0
      While True
         i = text.IndexOf("\u", i, StringComparison.Ordinal)
         If i = -1 Then Exit While

         Dim entityCharCode As Integer
         If i + 6 > text.Length OrElse Not Integer.TryParse(text.Substring(i + 2, 4), Globalization.NumberStyles.HexNumber, Nothing, entityCharCode) Then
            i += 2
            Continue While
         End If

         Try
            text = text.Replace(text.Substring(i, 6), If(
               entityCharCode = 8211 OrElse entityCharCode = 8212, "-",
               If(entityCharCode = 8220 OrElse entityCharCode = 8221, """", ChrW(entityCharCode))))
         Catch
         End Try

         i = 0
      End While

      Return text
   End Function
#End Region

#Region "WhiteSpace"
   ''' <summary>
   ''' Removes spaces and tabs only, turning tabs into spaces first so that one Replace takes both.
   ''' Newlines and other whitespace stay. Example: "a", a tab, then "b c" gives "abc".
   ''' </summary>
   Public Shared Function StripWhitespace(ByVal value As String) As String
      Return value.Replace(ControlChars.Tab, " "c).Replace(" ", "")
   End Function

   ''' <summary>
   ''' Upper-cases the first character of each word and lower-cases the rest. A word ends at a
   ''' separator or at punctuation other than the apostrophe, so "it's" becomes "It's" and "hello
   ''' WORLD-wide" becomes "Hello World-Wide". Tabs and newlines are not separators, so they don't
   ''' start a new word.
   ''' </summary>
   Public Shared Function Capitalise(ByVal value As String) As String
      If value.Length = 0 Then Return String.Empty
      Dim sb As New StringBuilder(value)
      Dim i As Integer = 0
      Dim c As Char
      While i < sb.Length
         If Char.IsLower(sb(i)) Then sb(i) = Char.ToUpper(sb(i))
         i += 1
         While i < sb.Length
            c = sb(i)
            If Char.IsSeparator(c) OrElse (Char.IsPunctuation(c) AndAlso c <> "'"c) Then Exit While
            If Char.IsUpper(c) Then sb(i) = Char.ToLower(c)
            i += 1
         End While
         While i < sb.Length
            c = sb(i)
            If Not Char.IsSeparator(c) AndAlso Not Char.IsPunctuation(c) Then Exit While
            i += 1
         End While
      End While
      Return sb.ToString()
   End Function

   ''' <summary>
   ''' Removes every match, ignoring case. The search restarts at the index of the last removal, so
   ''' text that joins up there is matched too. Example: removing "ab" from "xAbaby" leaves "xaby",
   ''' then "xy".
   ''' </summary>
   Public Shared Function RemoveCaseInsensitive(ByVal value As String, ByVal searchFor As String) As String
      Dim index As Integer = 0
      While True
         index = value.IndexOf(searchFor, index, StringComparison.OrdinalIgnoreCase)
         If index = -1 Then Return value
         value = value.Remove(index, searchFor.Length)
         If index >= value.Length Then Return value
      End While
   End Function

   ''' <summary>
   ''' CRLF is reduced to LF first so that it isn't doubled, tabs become spaces, and then each LF
   ''' becomes Environment.NewLine. A lone CR is left as it is. Text with no LF, CR or tab is
   ''' returned as the same string.
   ''' </summary>
   Public Shared Function ReplaceLfWithNewLine(ByVal value As String) As String
      If value.IndexOfAny({ControlChars.Lf, ControlChars.Cr, ControlChars.Tab}) = -1 Then Return value
      Return value.Replace(ControlChars.CrLf, ControlChars.Lf).Replace(ControlChars.Tab, " "c).Replace(ControlChars.Lf, Environment.NewLine)
   End Function

   ''' <summary>
   ''' Uses the same steps, but each line break becomes one space, so "a", CRLF, "b" gives "a b".
   ''' </summary>
   Public Shared Function ReplaceLfWithSpace(ByVal value As String) As String
      If value.IndexOfAny({ControlChars.Lf, ControlChars.Cr, ControlChars.Tab}) = -1 Then Return value
      Return value.Replace(ControlChars.CrLf, ControlChars.Lf).Replace(ControlChars.Tab, " "c).Replace(ControlChars.Lf, " "c)
   End Function

   ''' <summary>
   ''' Succeeds only with exactly one "/". Both sides are trimmed but not checked as numbers, so " 3
   ''' / 12 " gives "3" and "12", and "/" gives two empty strings. On False the ByRef outputs are
   ''' left untouched.
   ''' </summary>
   Public Shared Function TryParseNumberOfTotalString(ByVal value As String, ByRef number As String, ByRef total As String) As Boolean
      Dim values() As String = value.Split({"/"c})
      If values.Length <> 2 Then Return False
      number = values(0).Trim()
      total = values(1).Trim()
      Return True
   End Function

   ''' <summary>
   ''' Parts that don't parse as UShort, including negatives and numbers over 65535, stay 0.
   ''' Example: "3/12" gives 3 and 12, "7" gives 7 and 0, and "x/12" gives 0 and 12.
   ''' </summary>
   Public Shared Sub ParseNumberOfTotalString(ByVal value As String, ByRef number As Integer, ByRef total As Integer)
      number = 0
      total = 0
      If value.Length = 0 Then Exit Sub
      Dim parsedNumber As UShort
      Dim i As Integer = value.IndexOf("/")
      If i = -1 Then
         If UShort.TryParse(value, parsedNumber) Then number = parsedNumber
      Else
         If UShort.TryParse(value.Substring(0, i), parsedNumber) Then number = parsedNumber
         If UShort.TryParse(value.Substring(i + 1), parsedNumber) Then total = parsedNumber
      End If
   End Sub
#End Region

#Region "Crypto"
   ''' <summary>
   ''' Computes HMAC-SHA256 over the UTF-8 bytes of value, keyed with the UTF-8 bytes of secretKey.
   ''' The 32-byte result is returned as 44 Base64 characters, and the same pair always gives the
   ''' same text.
   ''' </summary>
   Public Shared Function GetHash(ByVal value As String, ByVal secretKey As String) As String
      Dim hasher As New Security.Cryptography.HMACSHA256(Encoding.UTF8.GetBytes(secretKey))
      Return Convert.ToBase64String(hasher.ComputeHash(Encoding.UTF8.GetBytes(value)))
   End Function
#End Region

#Region "UTF"
   ''' <summary>
   ''' Uri.EscapeDataString does most of the work. Any of ' ( ) * ! it left literal are escaped
   ''' afterwards, and an escaped tilde is turned back into "~". After these steps only ASCII
   ''' letters, digits and - . _ ~ stay unescaped. Example: "it's" gives "it%27s".
   ''' </summary>
   Public Shared Function EncodeRfc3986(ByVal value As String) As String
      Dim sb As New StringBuilder(Uri.EscapeDataString(value))
      sb.Replace("'", "%27").Replace("(", "%28").Replace(")", "%29").Replace("*", "%2A").Replace("!", "%21").Replace("%7E", "~")
      Return sb.ToString
   End Function

   ''' <summary>
   ''' Quality words rank by where a case-insensitive substring search finds them in the list
   ''' string, so Fair sorts before Medium ("Fair" at 5, "Medium" at 10, result -5). An empty string
   ''' is found at 0, so it counts as known and sorts before any other known word. A known word
   ''' sorts after an unknown one, and two unknowns compare ordinally ignoring case. The result is a
   ''' difference of positions, not only -1, 0 or 1.
   ''' </summary>
   Public Shared Function CompareQualityStrings(ByVal quality1 As String, ByVal quality2 As String) As Integer
      Dim index1 As Integer = "Poor;Fair;Medium;High;Highest;".IndexOf(quality1, StringComparison.OrdinalIgnoreCase)
      Dim index2 As Integer = "Poor;Fair;Medium;High;Highest;".IndexOf(quality2, StringComparison.OrdinalIgnoreCase)

      If index1 <> -1 Then
         If index2 <> -1 Then
            If quality1.Length = 0 Then
               If quality2.Length = 0 Then Return 0
               Return -1
            ElseIf quality2.Length = 0 Then
               Return 1
            End If
            Return index1 - index2
         Else
            Return 1
         End If
      ElseIf index2 <> -1 Then
         Return -1
      End If

      Return String.Compare(quality1, quality2, StringComparison.OrdinalIgnoreCase)
   End Function
#End Region

#Region "Size"
   ''' <summary>
   ''' Sizes up to the first threshold show as whole kilobytes, then megabytes and gigabytes with
   ''' one decimal, dividing by powers of 1024. Examples: 500000 gives "488 K", 2000000 gives "1.9
   ''' MB", and 5000000000 gives "4.7 GB". Math.Round rounds halves to even, the decimal separator
   ''' follows the culture, and only the MB and GB units are translated. Zero or less gives the n/a
   ''' text.
   ''' </summary>
   Public Shared Function FileSizeToString(ByVal value As Double) As String
      If value <= 0 Then Return Localisation.NaValue
      If value <= 1048050.0 Then Return Math.Round(value / 1024, 0).ToString & " K"
      If value <= 1020054732.0 Then Return Math.Round(value / (1024 * 1024), 1).ToString & " " & Localisation.GetTranslation("Main.msg.MB", "MB")
      Return Math.Round(value / (1024 * 1024 * 1024), 1).ToString & " " & Localisation.GetTranslation("Main.msg.GB", "GB")
   End Function
#End Region

#Region "MimeType"
   ''' <summary>
   ''' The buffer is sized to stream.Length and filled from the current position. The stream must
   ''' therefore report its length and be positioned at its start for the whole content to be
   ''' decoded.
   ''' </summary>
   Public Shared Function GetTextFromStream(ByVal stream As Stream) As String
      Dim buffer(CInt(stream.Length) - 1) As Byte
      stream.Read(buffer, 0, buffer.Length)
      Return GetTextFromData(buffer)
   End Function

   ''' <summary>
   ''' A leading byte-order mark picks the encoding and is skipped. The UTF-32 tests come before the
   ''' UTF-16 ones because the little-endian UTF-32 marker starts with the same two bytes as the
   ''' little-endian UTF-16 marker. Without a marker, the bytes are scanned for UTF-8 sequences.
   ''' </summary>
   Public Shared Function GetTextFromData(ByVal buffer() As Byte) As String
      If buffer.Length >= 4 AndAlso buffer(0) = &H0 AndAlso buffer(1) = &H0 AndAlso buffer(2) = &HFE AndAlso buffer(3) = &HFF Then
         Return Text.Encoding.GetEncoding("utf-32BE").GetString(buffer, 4, buffer.Length - 4)
      ElseIf buffer.Length >= 4 AndAlso buffer(0) = &HFF AndAlso buffer(1) = &HFE AndAlso buffer(2) = &H0 AndAlso buffer(3) = &H0 Then
         Return Encoding.UTF32.GetString(buffer, 4, buffer.Length - 4)
      ElseIf buffer.Length >= 2 AndAlso buffer(0) = &HFE AndAlso buffer(1) = &HFF Then
         Return Encoding.BigEndianUnicode.GetString(buffer, 2, buffer.Length - 2)
      ElseIf buffer.Length >= 2 AndAlso buffer(0) = &HFF AndAlso buffer(1) = &HFE Then
         Return Encoding.Unicode.GetString(buffer, 2, buffer.Length - 2)
      ElseIf buffer.Length >= 3 AndAlso buffer(0) = &HEF AndAlso buffer(1) = &HBB AndAlso buffer(2) = &HBF Then
         Return Encoding.UTF8.GetString(buffer, 3, buffer.Length - 3)
      ElseIf buffer.Length >= 3 AndAlso buffer(0) = &H2B AndAlso buffer(1) = &H2F AndAlso buffer(2) = &H76 Then
         Return Encoding.UTF7.GetString(buffer, 3, buffer.Length - 3)
      Else
         ' isUtf8 ends True only when at least one well-formed multi-byte sequence was seen and no
         ' invalid byte came before the scan stopped. Such a sequence is a lead byte C2–DF, E0–EF
         ' or F0–F4 followed by one to three bytes in 80–BF. Pure ASCII therefore goes to
         ' Encoding.Default. The scan stops four bytes short of the end so that the look-ahead
         ' stays inside the buffer, and buffers under five bytes skip the scan entirely.
         Dim isUtf8 As Boolean = False
         Dim i As Integer = 0
         While i < buffer.Length - 4
            If buffer(i) < &H80 Then
               i += 1
            ElseIf buffer(i) >= &HC2 AndAlso buffer(i) <= &HDF AndAlso buffer(i + 1) >= &H80 AndAlso buffer(i + 1) < &HC0 Then
               i += 2
               isUtf8 = True
            ElseIf buffer(i) >= &HE0 AndAlso buffer(i) <= &HEF AndAlso buffer(i + 1) >= &H80 AndAlso buffer(i + 1) < &HC0 AndAlso buffer(i + 2) >= &H80 AndAlso buffer(i + 2) < &HC0 Then
               i += 3
               isUtf8 = True
            ElseIf buffer(i) >= &HF0 AndAlso buffer(i) <= &HF4 AndAlso buffer(i + 1) >= &H80 AndAlso buffer(i + 1) < &HC0 AndAlso buffer(i + 2) >= &H80 AndAlso buffer(i + 2) < &HC0 AndAlso buffer(i + 3) >= &H80 AndAlso buffer(i + 3) < &HC0 Then
               i += 4
               isUtf8 = True
            Else
               isUtf8 = False
               Exit While
            End If
         End While

         If isUtf8 Then
            Return Encoding.UTF8.GetString(buffer)
         Else
            Return Encoding.Default.GetString(buffer)
         End If
      End If
   End Function
#End Region
End Class
