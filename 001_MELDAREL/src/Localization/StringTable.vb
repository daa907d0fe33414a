' The program's strings stay hidden behind these numbers. Each one gives a neutral placeholder
' of its number, except where data, a binding, a protocol, an API member name or a file format
' needs the exact value to work.
Namespace Localization

    ''' <summary>
    ''' Holds numbered text getters that take no arguments and keep no state. Each returns either
    ''' Placeholder of its own number or a fixed literal. AssemblyResolver's type initializer reads
    ''' GetText379 to GetText446, so editing any of those changes its embedded-assembly table. There
    ''' are only Shared members, but NotInheritable does not stop New StringTable(), because the
    ''' implicit public constructor is still there.
    ''' </summary>
    Public NotInheritable Class StringTable

        ''' <summary>
        ''' Builds "#" followed by the decimal digits. Integer.ToString() uses the "G" format of the
        ''' current culture, which adds no group separators, so 1000 gives "#1000" on any culture.
        ''' Only a negative argument would bring in the culture's negative sign.
        ''' </summary>
        Private Shared Function Placeholder(number As Integer) As String
            ' The concatenation runs on every call and yields a new String. Two calls to the same
            ' placeholder getter are therefore equal by = or String.Equals but not by Is, whereas
            ' the literal-returning getters hand back the same interned literal every time.
            Return "#" & number.ToString()
        End Function

        ''' <summary>
        ''' Returns "#8", two characters long. A placeholder's length is one plus its digit count,
        ''' so "#35" has three characters and "#509" has four.
        ''' </summary>
        Public Shared Function GetText8() As String
            Return Placeholder(8)
        End Function

        Public Shared Function GetText9() As String
            Return Placeholder(9)
        End Function

        Public Shared Function GetText10() As String
            Return Placeholder(10)
        End Function

        Public Shared Function GetText11() As String
            Return Placeholder(11)
        End Function

        Public Shared Function GetText12() As String
            Return Placeholder(12)
        End Function

        Public Shared Function GetText13() As String
            Return Placeholder(13)
        End Function

        Public Shared Function GetText14() As String
            Return Placeholder(14)
        End Function

        Public Shared Function GetText15() As String
            Return Placeholder(15)
        End Function

        Public Shared Function GetText16() As String
            Return Placeholder(16)
        End Function

        Public Shared Function GetText17() As String
            Return Placeholder(17)
        End Function

        Public Shared Function GetText18() As String
            Return Placeholder(18)
        End Function

        Public Shared Function GetText19() As String
            Return Placeholder(19)
        End Function

        Public Shared Function GetText20() As String
            Return Placeholder(20)
        End Function

        Public Shared Function GetText21() As String
            Return Placeholder(21)
        End Function

        Public Shared Function GetText22() As String
            Return Placeholder(22)
        End Function

        Public Shared Function GetText23() As String
            Return Placeholder(23)
        End Function

        Public Shared Function GetText24() As String
            Return Placeholder(24)
        End Function

        Public Shared Function GetText25() As String
            Return Placeholder(25)
        End Function

        Public Shared Function GetText26() As String
            Return Placeholder(26)
        End Function

        Public Shared Function GetText27() As String
            Return Placeholder(27)
        End Function

        Public Shared Function GetText28() As String
            Return Placeholder(28)
        End Function

        Public Shared Function GetText29() As String
            Return Placeholder(29)
        End Function

        Public Shared Function GetText30() As String
            Return Placeholder(30)
        End Function

        Public Shared Function GetText31() As String
            Return Placeholder(31)
        End Function

        Public Shared Function GetText32() As String
            Return Placeholder(32)
        End Function

        Public Shared Function GetText33() As String
            Return Placeholder(33)
        End Function

        Public Shared Function GetText34() As String
            Return Placeholder(34)
        End Function

        Public Shared Function GetText35() As String
            Return Placeholder(35)
        End Function

        ''' <summary>
        ''' A custom DateTime format: yyyy is the four-digit year, MM the month, dd the day, HH the
        ''' 24-hour hour, mm the minutes and ss the seconds. The letter T is not a specifier and is
        ''' copied as it stands, and so are the hyphens.
        ''' </summary>
        Public Shared Function GetText39() As String
            ' K adds the offset, such as +02:00, for a Local value, Z for a Utc value and nothing
            ' for an Unspecified one. Each colon is replaced by the culture's time separator, so
            ' formatting with the invariant culture is what keeps them as colons.
            Return "yyyy-MM-ddTHH:mm:ssK"
        End Function

        ''' <summary>
        ''' A camelCase name returned as a literal. Under an ordinal comparison "LastConnectionDate"
        ''' is a different string, so the lower-case first letter has to stay.
        ''' </summary>
        Public Shared Function GetText40() As String
            Return "lastConnectionDate"
        End Function

        Public Shared Function GetText42() As String
            Return Placeholder(42)
        End Function

        Public Shared Function GetText44() As String
            Return "{0}:{1}"
        End Function

        Public Shared Function GetText53() As String
            Return Placeholder(53)
        End Function

        ''' <summary>
        ''' The key under which the Windows Forms designer's ComponentResourceManager stores a
        ''' form's own Icon in the form's resources, "$this" standing for the form itself. A
        ''' resource lookup with any other spelling finds no entry.
        ''' </summary>
        Public Shared Function GetText54() As String
            Return "$this.Icon"
        End Function

        Public Shared Function GetText55() As String
            Return Placeholder(55)
        End Function

        Public Shared Function GetText56() As String
            Return Placeholder(56)
        End Function

        Public Shared Function GetText57() As String
            Return Placeholder(57)
        End Function

        Public Shared Function GetText58() As String
            Return Placeholder(58)
        End Function

        Public Shared Function GetText59() As String
            Return Placeholder(59)
        End Function

        Public Shared Function GetText60() As String
            Return Placeholder(60)
        End Function

        Public Shared Function GetText61() As String
            Return Placeholder(61)
        End Function

        Public Shared Function GetText62() As String
            Return Placeholder(62)
        End Function

        Public Shared Function GetText63() As String
            Return Placeholder(63)
        End Function

        Public Shared Function GetText64() As String
            Return Placeholder(64)
        End Function

        Public Shared Function GetText65() As String
            Return Placeholder(65)
        End Function

        Public Shared Function GetText66() As String
            Return Placeholder(66)
        End Function

        Public Shared Function GetText67() As String
            Return Placeholder(67)
        End Function

        Public Shared Function GetText68() As String
            Return Placeholder(68)
        End Function

        Public Shared Function GetText69() As String
            Return Placeholder(69)
        End Function

        Public Shared Function GetText70() As String
            Return Placeholder(70)
        End Function

        Public Shared Function GetText71() As String
            Return Placeholder(71)
        End Function

        Public Shared Function GetText72() As String
            Return Placeholder(72)
        End Function

        Public Shared Function GetText73() As String
            Return Placeholder(73)
        End Function

        Public Shared Function GetText74() As String
            Return Placeholder(74)
        End Function

        Public Shared Function GetText75() As String
            Return Placeholder(75)
        End Function

        Public Shared Function GetText76() As String
            Return Placeholder(76)
        End Function

        Public Shared Function GetText77() As String
            Return Placeholder(77)
        End Function

        Public Shared Function GetText78() As String
            Return Placeholder(78)
        End Function

        Public Shared Function GetText79() As String
            Return Placeholder(79)
        End Function

        ''' <summary>
        ''' Spelled as the Control.Visible member of Windows Forms. A lookup of a member by its text
        ''' name needs exactly this spelling.
        ''' </summary>
        Public Shared Function GetText80() As String
            Return "Visible"
        End Function

        Public Shared Function GetText81() As String
            Return Placeholder(81)
        End Function

        Public Shared Function GetText82() As String
            Return Placeholder(82)
        End Function

        Public Shared Function GetText83() As String
            Return Placeholder(83)
        End Function

        Public Shared Function GetText84() As String
            Return Placeholder(84)
        End Function

        Public Shared Function GetText85() As String
            Return Placeholder(85)
        End Function

        Public Shared Function GetText86() As String
            Return Placeholder(86)
        End Function

        Public Shared Function GetText87() As String
            Return Placeholder(87)
        End Function

        Public Shared Function GetText88() As String
            Return Placeholder(88)
        End Function

        Public Shared Function GetText89() As String
            Return Placeholder(89)
        End Function

        Public Shared Function GetText90() As String
            Return Placeholder(90)
        End Function

        Public Shared Function GetText91() As String
            Return Placeholder(91)
        End Function

        Public Shared Function GetText92() As String
            Return Placeholder(92)
        End Function

        Public Shared Function GetText93() As String
            Return Placeholder(93)
        End Function

        Public Shared Function GetText94() As String
            Return Placeholder(94)
        End Function

        Public Shared Function GetText95() As String
            Return Placeholder(95)
        End Function

        Public Shared Function GetText96() As String
            Return Placeholder(96)
        End Function

        Public Shared Function GetText97() As String
            Return Placeholder(97)
        End Function

        Public Shared Function GetText98() As String
            Return Placeholder(98)
        End Function

        Public Shared Function GetText99() As String
            Return Placeholder(99)
        End Function

        Public Shared Function GetText100() As String
            Return Placeholder(100)
        End Function

        Public Shared Function GetText101() As String
            Return Placeholder(101)
        End Function

        Public Shared Function GetText102() As String
            Return Placeholder(102)
        End Function

        Public Shared Function GetText103() As String
            Return Placeholder(103)
        End Function

        Public Shared Function GetText104() As String
            Return Placeholder(104)
        End Function

        Public Shared Function GetText105() As String
            Return Placeholder(105)
        End Function

        Public Shared Function GetText106() As String
            Return Placeholder(106)
        End Function

        Public Shared Function GetText107() As String
            Return Placeholder(107)
        End Function

        Public Shared Function GetText108() As String
            Return Placeholder(108)
        End Function

        Public Shared Function GetText109() As String
            Return Placeholder(109)
        End Function

        Public Shared Function GetText110() As String
            Return Placeholder(110)
        End Function

        Public Shared Function GetText111() As String
            Return Placeholder(111)
        End Function

        Public Shared Function GetText112() As String
            Return Placeholder(112)
        End Function

        Public Shared Function GetText113() As String
            Return Placeholder(113)
        End Function

        Public Shared Function GetText114() As String
            Return Placeholder(114)
        End Function

        Public Shared Function GetText115() As String
            Return Placeholder(115)
        End Function

        Public Shared Function GetText116() As String
            Return Placeholder(116)
        End Function

        Public Shared Function GetText117() As String
            Return Placeholder(117)
        End Function

        Public Shared Function GetText118() As String
            Return Placeholder(118)
        End Function

        Public Shared Function GetText119() As String
            Return Placeholder(119)
        End Function

        Public Shared Function GetText120() As String
            Return Placeholder(120)
        End Function

        Public Shared Function GetText121() As String
            Return Placeholder(121)
        End Function

        Public Shared Function GetText122() As String
            Return Placeholder(122)
        End Function

        Public Shared Function GetText123() As String
            Return Placeholder(123)
        End Function

        Public Shared Function GetText124() As String
            Return Placeholder(124)
        End Function

        Public Shared Function GetText125() As String
            Return Placeholder(125)
        End Function

        Public Shared Function GetText126() As String
            Return Placeholder(126)
        End Function

        Public Shared Function GetText127() As String
            Return Placeholder(127)
        End Function

        Public Shared Function GetText128() As String
            Return Placeholder(128)
        End Function

        Public Shared Function GetText129() As String
            Return Placeholder(129)
        End Function

        Public Shared Function GetText130() As String
            Return Placeholder(130)
        End Function

        Public Shared Function GetText131() As String
            Return Placeholder(131)
        End Function

        Public Shared Function GetText132() As String
            Return Placeholder(132)
        End Function

        Public Shared Function GetText133() As String
            Return Placeholder(133)
        End Function

        Public Shared Function GetText134() As String
            Return Placeholder(134)
        End Function

        Public Shared Function GetText135() As String
            Return Placeholder(135)
        End Function

        Public Shared Function GetText136() As String
            Return Placeholder(136)
        End Function

        Public Shared Function GetText137() As String
            Return Placeholder(137)
        End Function

        Public Shared Function GetText138() As String
            Return Placeholder(138)
        End Function

        Public Shared Function GetText139() As String
            Return Placeholder(139)
        End Function

        Public Shared Function GetText140() As String
            Return Placeholder(140)
        End Function

        Public Shared Function GetText141() As String
            Return Placeholder(141)
        End Function

        Public Shared Function GetText142() As String
            Return Placeholder(142)
        End Function

        Public Shared Function GetText143() As String
            Return Placeholder(143)
        End Function

        Public Shared Function GetText144() As String
            Return Placeholder(144)
        End Function

        Public Shared Function GetText145() As String
            Return Placeholder(145)
        End Function

        Public Shared Function GetText146() As String
            Return Placeholder(146)
        End Function

        Public Shared Function GetText147() As String
            Return Placeholder(147)
        End Function

        Public Shared Function GetText148() As String
            Return Placeholder(148)
        End Function

        Public Shared Function GetText149() As String
            Return Placeholder(149)
        End Function

        Public Shared Function GetText150() As String
            Return Placeholder(150)
        End Function

        Public Shared Function GetText151() As String
            Return Placeholder(151)
        End Function

        Public Shared Function GetText152() As String
            Return Placeholder(152)
        End Function

        Public Shared Function GetText153() As String
            Return Placeholder(153)
        End Function

        Public Shared Function GetText154() As String
            Return Placeholder(154)
        End Function

        Public Shared Function GetText155() As String
            Return Placeholder(155)
        End Function

        Public Shared Function GetText156() As String
            Return Placeholder(156)
        End Function

        Public Shared Function GetText157() As String
            Return Placeholder(157)
        End Function

        Public Shared Function GetText158() As String
            Return Placeholder(158)
        End Function

        Public Shared Function GetText159() As String
            Return Placeholder(159)
        End Function

        Public Shared Function GetText160() As String
            Return Placeholder(160)
        End Function

        Public Shared Function GetText161() As String
            Return Placeholder(161)
        End Function

        ''' <summary>
        ''' Opens a run of fixed PascalCase or upper-case names (Model, Description, IP, MAC, FW,
        ''' SN, LastSeen, DevicePort, DeviceProtocol, L4CloudPortAction, L4CloudPort, Excluded,
        ''' StreamState) among the placeholders. They differ in case style from the camelCase names
        ''' starting at GetText255, so an ordinal comparison never equates a name from one group
        ''' with one from the other.
        ''' </summary>
        Public Shared Function GetText162() As String
            Return "Model"
        End Function

        Public Shared Function GetText163() As String
            Return Placeholder(163)
        End Function

        Public Shared Function GetText164() As String
            Return "Description"
        End Function

        Public Shared Function GetText165() As String
            Return Placeholder(165)
        End Function

        ''' <summary>
        ''' Two capital letters; under an ordinal comparison "Ip" or "ip" would not equal it. The
        ''' same holds for "MAC", "FW" and "SN" further down.
        ''' </summary>
        Public Shared Function GetText166() As String
            Return "IP"
        End Function

        Public Shared Function GetText167() As String
            Return Placeholder(167)
        End Function

        Public Shared Function GetText168() As String
            Return Placeholder(168)
        End Function

        Public Shared Function GetText169() As String
            Return "MAC"
        End Function

        Public Shared Function GetText170() As String
            Return Placeholder(170)
        End Function

        Public Shared Function GetText171() As String
            Return Placeholder(171)
        End Function

        Public Shared Function GetText172() As String
            Return "FW"
        End Function

        Public Shared Function GetText173() As String
            Return Placeholder(173)
        End Function

        Public Shared Function GetText174() As String
            Return Placeholder(174)
        End Function

        Public Shared Function GetText175() As String
            Return "SN"
        End Function

        Public Shared Function GetText176() As String
            Return Placeholder(176)
        End Function

        Public Shared Function GetText177() As String
            Return "LastSeen"
        End Function

        Public Shared Function GetText178() As String
            Return Placeholder(178)
        End Function

        Public Shared Function GetText179() As String
            Return Placeholder(179)
        End Function

        ''' <summary>
        ''' DevicePort and GetText184's DeviceProtocol share the prefix "Device", so
        ''' StartsWith("Device") is True for both, and only a full equality test tells them apart.
        ''' </summary>
        Public Shared Function GetText180() As String
            Return "DevicePort"
        End Function

        Public Shared Function GetText181() As String
            Return Placeholder(181)
        End Function

        Public Shared Function GetText182() As String
            Return Placeholder(182)
        End Function

        Public Shared Function GetText183() As String
            Return Placeholder(183)
        End Function

        Public Shared Function GetText184() As String
            Return "DeviceProtocol"
        End Function

        Public Shared Function GetText185() As String
            Return Placeholder(185)
        End Function

        Public Shared Function GetText186() As String
            Return Placeholder(186)
        End Function

        ''' <summary>
        ''' L4CloudPortAction begins with the whole of GetText190's "L4CloudPort". StartsWith or
        ''' Contains with the shorter name is therefore also True for this one, and only an exact
        ''' comparison keeps the two apart.
        ''' </summary>
        Public Shared Function GetText187() As String
            Return "L4CloudPortAction"
        End Function

        Public Shared Function GetText188() As String
            Return Placeholder(188)
        End Function

        Public Shared Function GetText189() As String
            Return Placeholder(189)
        End Function

        Public Shared Function GetText190() As String
            Return "L4CloudPort"
        End Function

        Public Shared Function GetText191() As String
            Return Placeholder(191)
        End Function

        Public Shared Function GetText192() As String
            Return Placeholder(192)
        End Function

        Public Shared Function GetText193() As String
            Return "Excluded"
        End Function

        Public Shared Function GetText194() As String
            Return Placeholder(194)
        End Function

        Public Shared Function GetText195() As String
            Return "StreamState"
        End Function

        Public Shared Function GetText196() As String
            Return Placeholder(196)
        End Function

        Public Shared Function GetText197() As String
            Return Placeholder(197)
        End Function

        Public Shared Function GetText198() As String
            Return Placeholder(198)
        End Function

        Public Shared Function GetText199() As String
            Return Placeholder(199)
        End Function

        Public Shared Function GetText200() As String
            Return Placeholder(200)
        End Function

        Public Shared Function GetText201() As String
            Return Placeholder(201)
        End Function

        Public Shared Function GetText202() As String
            Return Placeholder(202)
        End Function

        Public Shared Function GetText203() As String
            Return Placeholder(203)
        End Function

        Public Shared Function GetText204() As String
            Return Placeholder(204)
        End Function

        Public Shared Function GetText205() As String
            Return Placeholder(205)
        End Function

        Public Shared Function GetText206() As String
            Return Placeholder(206)
        End Function

        Public Shared Function GetText207() As String
            Return Placeholder(207)
        End Function

        Public Shared Function GetText208() As String
            Return Placeholder(208)
        End Function

        Public Shared Function GetText209() As String
            Return Placeholder(209)
        End Function

        Public Shared Function GetText210() As String
            Return Placeholder(210)
        End Function

        Public Shared Function GetText211() As String
            Return Placeholder(211)
        End Function

        Public Shared Function GetText212() As String
            Return Placeholder(212)
        End Function

        Public Shared Function GetText213() As String
            Return Placeholder(213)
        End Function

        Public Shared Function GetText214() As String
            Return Placeholder(214)
        End Function

        Public Shared Function GetText215() As String
            Return Placeholder(215)
        End Function

        Public Shared Function GetText216() As String
            Return Placeholder(216)
        End Function

        Public Shared Function GetText217() As String
            Return Placeholder(217)
        End Function

        Public Shared Function GetText218() As String
            Return Placeholder(218)
        End Function

        Public Shared Function GetText219() As String
            Return Placeholder(219)
        End Function

        Public Shared Function GetText220() As String
            Return Placeholder(220)
        End Function

        Public Shared Function GetText221() As String
            Return Placeholder(221)
        End Function

        Public Shared Function GetText222() As String
            Return Placeholder(222)
        End Function

        Public Shared Function GetText223() As String
            Return Placeholder(223)
        End Function

        Public Shared Function GetText224() As String
            Return Placeholder(224)
        End Function

        Public Shared Function GetText225() As String
            Return Placeholder(225)
        End Function

        Public Shared Function GetText226() As String
            Return Placeholder(226)
        End Function

        Public Shared Function GetText227() As String
            Return Placeholder(227)
        End Function

        Public Shared Function GetText228() As String
            Return Placeholder(228)
        End Function

        Public Shared Function GetText229() As String
            Return Placeholder(229)
        End Function

        Public Shared Function GetText230() As String
            Return Placeholder(230)
        End Function

        Public Shared Function GetText231() As String
            Return Placeholder(231)
        End Function

        Public Shared Function GetText232() As String
            Return Placeholder(232)
        End Function

        ''' <summary>
        ''' The three-slot form of GetText44: String.Format with "a", "b" and "c" gives "a:b:c". The
        ''' indexes must stay 0 to 2, because an index at or above the argument count throws
        ''' FormatException.
        ''' </summary>
        Public Shared Function GetText233() As String
            Return "{0}:{1}:{2}"
        End Function

        ''' <summary>
        ''' The exact name of the String.ToUpper method. Reflection lookups such as Type.GetMethod
        ''' compare names case-sensitively by default, so "toUpper" would find no member.
        ''' </summary>
        Public Shared Function GetText234() As String
            Return "ToUpper"
        End Function

        ''' <summary>
        ''' A host prefix ending in a colon, ready for a port to be appended: "localhost:" &amp;
        ''' 5000 gives "localhost:5000".
        ''' </summary>
        Public Shared Function GetText235() As String
            Return "localhost:"
        End Function

        Public Shared Function GetText236() As String
            Return "http://localhost:"
        End Function

        Public Shared Function GetText237() As String
            Return "https://localhost:"
        End Function

        Public Shared Function GetText238() As String
            Return Placeholder(238)
        End Function

        Public Shared Function GetText239() As String
            Return Placeholder(239)
        End Function

        Public Shared Function GetText240() As String
            Return Placeholder(240)
        End Function

        Public Shared Function GetText241() As String
            Return Placeholder(241)
        End Function

        Public Shared Function GetText242() As String
            Return Placeholder(242)
        End Function

        Public Shared Function GetText243() As String
            Return Placeholder(243)
        End Function

        Public Shared Function GetText244() As String
            Return Placeholder(244)
        End Function

        Public Shared Function GetText245() As String
            Return Placeholder(245)
        End Function

        Public Shared Function GetText246() As String
            Return Placeholder(246)
        End Function

        Public Shared Function GetText247() As String
            Return Placeholder(247)
        End Function

        Public Shared Function GetText248() As String
            Return Placeholder(248)
        End Function

        Public Shared Function GetText249() As String
            Return Placeholder(249)
        End Function

        Public Shared Function GetText250() As String
            Return Placeholder(250)
        End Function

        Public Shared Function GetText251() As String
            Return Placeholder(251)
        End Function

        Public Shared Function GetText252() As String
            Return Placeholder(252)
        End Function

        Public Shared Function GetText253() As String
            Return Placeholder(253)
        End Function

        Public Shared Function GetText254() As String
            Return Placeholder(254)
        End Function

        ''' <summary>
        ''' One of five camelCase names built around "name": this one, GetText263 "name", GetText267
        ''' "projectName", GetText314 "partnerName" and GetText316 "userName". An ordinal
        ''' EndsWith("Name") is True for the four longer ones but False for GetText263, whose n is
        ''' lower-case.
        ''' </summary>
        Public Shared Function GetText255() As String
            Return "parentName"
        End Function

        Public Shared Function GetText256() As String
            Return Placeholder(256)
        End Function

        Public Shared Function GetText257() As String
            Return Placeholder(257)
        End Function

        Public Shared Function GetText258() As String
            Return Placeholder(258)
        End Function

        Public Shared Function GetText259() As String
            Return "accountDisplay"
        End Function

        Public Shared Function GetText260() As String
            Return Placeholder(260)
        End Function

        Public Shared Function GetText261() As String
            Return Placeholder(261)
        End Function

        Public Shared Function GetText262() As String
            Return Placeholder(262)
        End Function

        Public Shared Function GetText263() As String
            Return "name"
        End Function

        Public Shared Function GetText264() As String
            Return Placeholder(264)
        End Function

        Public Shared Function GetText265() As String
            Return Placeholder(265)
        End Function

        Public Shared Function GetText266() As String
            Return Placeholder(266)
        End Function

        Public Shared Function GetText267() As String
            Return "projectName"
        End Function

        Public Shared Function GetText268() As String
            Return Placeholder(268)
        End Function

        Public Shared Function GetText269() As String
            Return Placeholder(269)
        End Function

        Public Shared Function GetText270() As String
            Return "country"
        End Function

        Public Shared Function GetText271() As String
            Return Placeholder(271)
        End Function

        Public Shared Function GetText272() As String
            Return "location"
        End Function

        Public Shared Function GetText273() As String
            Return Placeholder(273)
        End Function

        Public Shared Function GetText274() As String
            Return Placeholder(274)
        End Function

        Public Shared Function GetText275() As String
            Return "serialNumber"
        End Function

        Public Shared Function GetText276() As String
            Return Placeholder(276)
        End Function

        ''' <summary>
        ''' Starts with a capital, unlike GetText259 "accountDisplay" and GetText310
        ''' "partnerDisplay". All three end in "Display", but only this one is PascalCase, so a
        ''' case-sensitive comparison never mixes the two styles.
        ''' </summary>
        Public Shared Function GetText277() As String
            Return "CoreSoftwareVersionDisplay"
        End Function

        Public Shared Function GetText278() As String
            Return Placeholder(278)
        End Function

        Public Shared Function GetText279() As String
            Return Placeholder(279)
        End Function

        Public Shared Function GetText280() As String
            Return Placeholder(280)
        End Function

        ''' <summary>
        ''' "connected", GetText284 "enabled" and GetText287 "expired" are all lower-case. An
        ''' ordinal comparison with a capitalised form such as "Enabled" is False, so their case has
        ''' to be kept.
        ''' </summary>
        Public Shared Function GetText281() As String
            Return "connected"
        End Function

        Public Shared Function GetText282() As String
            Return Placeholder(282)
        End Function

        Public Shared Function GetText283() As String
            Return Placeholder(283)
        End Function

        Public Shared Function GetText284() As String
            Return "enabled"
        End Function

        Public Shared Function GetText285() As String
            Return Placeholder(285)
        End Function

        Public Shared Function GetText286() As String
            Return Placeholder(286)
        End Function

        Public Shared Function GetText287() As String
            Return "expired"
        End Function

        Public Shared Function GetText288() As String
            Return Placeholder(288)
        End Function

        Public Shared Function GetText289() As String
            Return Placeholder(289)
        End Function

        Public Shared Function GetText290() As String
            Return Placeholder(290)
        End Function

        Public Shared Function GetText291() As String
            Return Placeholder(291)
        End Function

        Public Shared Function GetText292() As String
            Return "uid"
        End Function

        Public Shared Function GetText293() As String
            Return Placeholder(293)
        End Function

        Public Shared Function GetText294() As String
            Return Placeholder(294)
        End Function

        Public Shared Function GetText295() As String
            Return Placeholder(295)
        End Function

        Public Shared Function GetText296() As String
            Return Placeholder(296)
        End Function

        Public Shared Function GetText297() As String
            Return Placeholder(297)
        End Function

        Public Shared Function GetText298() As String
            Return Placeholder(298)
        End Function

        Public Shared Function GetText299() As String
            Return Placeholder(299)
        End Function

        Public Shared Function GetText300() As String
            Return Placeholder(300)
        End Function

        Public Shared Function GetText301() As String
            Return Placeholder(301)
        End Function

        Public Shared Function GetText302() As String
            Return Placeholder(302)
        End Function

        Public Shared Function GetText303() As String
            Return Placeholder(303)
        End Function

        Public Shared Function GetText304() As String
            Return Placeholder(304)
        End Function

        Public Shared Function GetText305() As String
            Return Placeholder(305)
        End Function

        Public Shared Function GetText306() As String
            Return Placeholder(306)
        End Function

        Public Shared Function GetText307() As String
            Return Placeholder(307)
        End Function

        Public Shared Function GetText308() As String
            Return Placeholder(308)
        End Function

        Public Shared Function GetText309() As String
            Return Placeholder(309)
        End Function

        Public Shared Function GetText310() As String
            Return "partnerDisplay"
        End Function

        Public Shared Function GetText311() As String
            Return Placeholder(311)
        End Function

        Public Shared Function GetText312() As String
            Return Placeholder(312)
        End Function

        Public Shared Function GetText313() As String
            Return Placeholder(313)
        End Function

        Public Shared Function GetText314() As String
            Return "partnerName"
        End Function

        Public Shared Function GetText315() As String
            Return Placeholder(315)
        End Function

        Public Shared Function GetText316() As String
            Return "userName"
        End Function

        Public Shared Function GetText317() As String
            Return Placeholder(317)
        End Function

        Public Shared Function GetText318() As String
            Return Placeholder(318)
        End Function

        Public Shared Function GetText319() As String
            Return "userProfile"
        End Function

        Public Shared Function GetText320() As String
            Return Placeholder(320)
        End Function

        Public Shared Function GetText321() As String
            Return Placeholder(321)
        End Function

        Public Shared Function GetText322() As String
            Return Placeholder(322)
        End Function

        Public Shared Function GetText323() As String
            Return Placeholder(323)
        End Function

        Public Shared Function GetText324() As String
            Return Placeholder(324)
        End Function

        Public Shared Function GetText325() As String
            Return Placeholder(325)
        End Function

        Public Shared Function GetText326() As String
            Return Placeholder(326)
        End Function

        Public Shared Function GetText327() As String
            Return Placeholder(327)
        End Function

        Public Shared Function GetText328() As String
            Return Placeholder(328)
        End Function

        Public Shared Function GetText329() As String
            Return Placeholder(329)
        End Function

        Public Shared Function GetText330() As String
            Return Placeholder(330)
        End Function

        Public Shared Function GetText331() As String
            Return Placeholder(331)
        End Function

        Public Shared Function GetText332() As String
            Return Placeholder(332)
        End Function

        Public Shared Function GetText333() As String
            Return Placeholder(333)
        End Function

        Public Shared Function GetText334() As String
            Return Placeholder(334)
        End Function

        Public Shared Function GetText335() As String
            Return Placeholder(335)
        End Function

        Public Shared Function GetText336() As String
            Return Placeholder(336)
        End Function

        Public Shared Function GetText337() As String
            Return Placeholder(337)
        End Function

        Public Shared Function GetText338() As String
            Return Placeholder(338)
        End Function

        Public Shared Function GetText339() As String
            Return Placeholder(339)
        End Function

        Public Shared Function GetText340() As String
            Return Placeholder(340)
        End Function

        Public Shared Function GetText341() As String
            Return Placeholder(341)
        End Function

        Public Shared Function GetText342() As String
            Return Placeholder(342)
        End Function

        Public Shared Function GetText343() As String
            Return Placeholder(343)
        End Function

        Public Shared Function GetText344() As String
            Return Placeholder(344)
        End Function

        Public Shared Function GetText345() As String
            Return Placeholder(345)
        End Function

        Public Shared Function GetText346() As String
            Return Placeholder(346)
        End Function

        Public Shared Function GetText347() As String
            Return Placeholder(347)
        End Function

        Public Shared Function GetText348() As String
            Return Placeholder(348)
        End Function

        Public Shared Function GetText349() As String
            Return Placeholder(349)
        End Function

        Public Shared Function GetText350() As String
            Return Placeholder(350)
        End Function

        ''' <summary>
        ''' The key of the first entry AssemblyResolver's static constructor adds to
        ''' ManagedAssemblies, paired with GetText380 as its resource name. "#379" has no letters,
        ''' so ToLowerInvariant leaves it unchanged, and a request matches only when
        ''' GetFullAssemblyName yields exactly "#379".
        ''' </summary>
        Public Shared Function GetText379() As String
            Return Placeholder(379)
        End Function

        ''' <summary>
        ''' The resource name for key GetText379. "#380" does not end with ".deflated", so
        ''' GetResourceStream skips the DeflateStream branch and returns
        ''' GetManifestResourceStream("#380") directly, or Nothing when no resource of that name is
        ''' embedded.
        ''' </summary>
        Public Shared Function GetText380() As String
            Return Placeholder(380)
        End Function

        ''' <summary>
        ''' The second key, paired with GetText382. Its number differs from that of every other key,
        ''' so Dictionary.Add in the static constructor meets no duplicate.
        ''' </summary>
        Public Shared Function GetText381() As String
            Return Placeholder(381)
        End Function

        Public Shared Function GetText382() As String
            Return Placeholder(382)
        End Function

        ''' <summary>
        ''' The third key, paired with GetText384. For a request with culture "de" on this name,
        ''' GetFullAssemblyName would build "de.#383", a different key, so only a neutral-culture
        ''' request reaches this entry.
        ''' </summary>
        Public Shared Function GetText383() As String
            Return Placeholder(383)
        End Function

        Public Shared Function GetText384() As String
            Return Placeholder(384)
        End Function

        ''' <summary>
        ''' The fourth key, paired with GetText386. These getters run once, inside the type
        ''' initializer, and later lookups only compare against the strings already stored.
        ''' </summary>
        Public Shared Function GetText385() As String
            Return Placeholder(385)
        End Function

        Public Shared Function GetText386() As String
            Return Placeholder(386)
        End Function

        ''' <summary>
        ''' The fifth key, paired with GetText388. TryGetValue compares ordinally, so "#387" and
        ''' "#387 " with a trailing space are different keys.
        ''' </summary>
        Public Shared Function GetText387() As String
            Return Placeholder(387)
        End Function

        Public Shared Function GetText388() As String
            Return Placeholder(388)
        End Function

        ''' <summary>
        ''' The sixth key, paired with GetText390. GetResourceStream tests the value with a
        ''' current-culture EndsWith, and "#390" has no ".deflated" suffix under any culture.
        ''' </summary>
        Public Shared Function GetText389() As String
            Return Placeholder(389)
        End Function

        Public Shared Function GetText390() As String
            Return Placeholder(390)
        End Function

        ''' <summary>
        ''' The seventh key, paired with GetText392. When the resource exists, StreamToBytes sizes
        ''' its array from Length: a 5,120-byte resource gives bytes(5119), which has 5,120
        ''' elements.
        ''' </summary>
        Public Shared Function GetText391() As String
            Return Placeholder(391)
        End Function

        Public Shared Function GetText392() As String
            Return Placeholder(392)
        End Function

        ''' <summary>
        ''' The eighth key, paired with GetText394. The shown static constructor adds nothing to
        ''' ManagedAssemblySymbols, so the symbol lookup for "#393" misses and LoadAssembly uses the
        ''' one-argument Assembly.Load.
        ''' </summary>
        Public Shared Function GetText393() As String
            Return Placeholder(393)
        End Function

        Public Shared Function GetText394() As String
            Return Placeholder(394)
        End Function

        ''' <summary>
        ''' The ninth key, paired with GetText396. A miss here makes LoadAssembly return Nothing,
        ''' and ResolveAssembly then stores the requested display name in _assemblies, so the next
        ''' request for that name returns Nothing at once.
        ''' </summary>
        Public Shared Function GetText395() As String
            Return Placeholder(395)
        End Function

        Public Shared Function GetText396() As String
            Return Placeholder(396)
        End Function

        ''' <summary>
        ''' The tenth key, paired with GetText398. GetLoadedAssembly runs before this table is read,
        ''' so once an assembly with the same simple name and culture is loaded, the table is not
        ''' consulted again for it.
        ''' </summary>
        Public Shared Function GetText397() As String
            Return Placeholder(397)
        End Function

        Public Shared Function GetText398() As String
            Return Placeholder(398)
        End Function

        ''' <summary>
        ''' The eleventh key. Entry n, counting from 1, has the key GetText(377 + 2n) and the value
        ''' GetText(378 + 2n); for n = 11 that gives 399 and 400.
        ''' </summary>
        Public Shared Function GetText399() As String
            Return Placeholder(399)
        End Function

        Public Shared Function GetText400() As String
            Return Placeholder(400)
        End Function

        ''' <summary>
        ''' The twelfth key, paired with GetText402, matching the formula: 377 + 24 = 401.
        ''' </summary>
        Public Shared Function GetText401() As String
            Return Placeholder(401)
        End Function

        Public Shared Function GetText402() As String
            Return Placeholder(402)
        End Function

        ''' <summary>
        ''' The thirteenth key, paired with GetText404. If the first Register call passes False, no
        ''' AssemblyResolve handler is attached, so this lookup happens only through a direct
        ''' ResolveAssembly call.
        ''' </summary>
        Public Shared Function GetText403() As String
            Return Placeholder(403)
        End Function

        Public Shared Function GetText404() As String
            Return Placeholder(404)
        End Function

        ''' <summary>
        ''' The fourteenth key, paired with GetText406. GetManifestResourceStream matches resource
        ''' names case-sensitively, but "#406" has no letters, so case plays no part.
        ''' </summary>
        Public Shared Function GetText405() As String
            Return Placeholder(405)
        End Function

        Public Shared Function GetText406() As String
            Return Placeholder(406)
        End Function

        ''' <summary>
        ''' The fifteenth key, paired with GetText408. A value ending in ".deflated" would instead
        ''' go through DeflateStream and CopyStream. If every Read filled the buffer, 200,000
        ''' inflated bytes would take three writes of 81,920, 81,920 and 36,160 bytes.
        ''' </summary>
        Public Shared Function GetText407() As String
            Return Placeholder(407)
        End Function

        Public Shared Function GetText408() As String
            Return Placeholder(408)
        End Function

        ''' <summary>
        ''' The sixteenth key, paired with GetText410. The lookup key holds only the culture and the
        ''' lowered simple name, so two requests that differ only in Version or PublicKeyToken both
        ''' land on this entry.
        ''' </summary>
        Public Shared Function GetText409() As String
            Return Placeholder(409)
        End Function

        Public Shared Function GetText410() As String
            Return Placeholder(410)
        End Function

        ''' <summary>
        ''' The seventeenth key, paired with GetText412. Of the 34 entries, the first 17 end here.
        ''' </summary>
        Public Shared Function GetText411() As String
            Return Placeholder(411)
        End Function

        Public Shared Function GetText412() As String
            Return Placeholder(412)
        End Function

        ''' <summary>
        ''' The eighteenth key, paired with GetText414. ResolveAssembly builds an AssemblyName from
        ''' e.Name, and only its Name and CultureInfo go into the key compared here.
        ''' </summary>
        Public Shared Function GetText413() As String
            Return Placeholder(413)
        End Function

        Public Shared Function GetText414() As String
            Return Placeholder(414)
        End Function

        ''' <summary>
        ''' The nineteenth key, paired with GetText416. GetFullAssemblyName adds a culture prefix
        ''' only when CultureInfo.Name is not empty, so an invariant-culture request also yields the
        ''' bare "#415".
        ''' </summary>
        Public Shared Function GetText415() As String
            Return Placeholder(415)
        End Function

        Public Shared Function GetText416() As String
            Return Placeholder(416)
        End Function

        ''' <summary>
        ''' The twentieth key, paired with GetText418. Both getters are called while the type
        ''' initializer runs, so an exception in either would fail AssemblyResolver's
        ''' initialization.
        ''' </summary>
        Public Shared Function GetText417() As String
            Return Placeholder(417)
        End Function

        Public Shared Function GetText418() As String
            Return Placeholder(418)
        End Function

        ''' <summary>
        ''' The twenty-first key, paired with GetText420. _assemblies is keyed by the full display
        ''' name e.Name, not by this lowered key, so failed requests for "#419, Culture=neutral" and
        ''' for "#419" are remembered separately.
        ''' </summary>
        Public Shared Function GetText419() As String
            Return Placeholder(419)
        End Function

        Public Shared Function GetText420() As String
            Return Placeholder(420)
        End Function

        ''' <summary>
        ''' The twenty-second key, paired with GetText422. The shown class never removes a name from
        ''' _assemblies, so once a request misses, ResolveAssembly keeps returning Nothing for that
        ''' exact display name.
        ''' </summary>
        Public Shared Function GetText421() As String
            Return Placeholder(421)
        End Function

        Public Shared Function GetText422() As String
            Return Placeholder(422)
        End Function

        ''' <summary>
        ''' The twenty-third key, paired with GetText424. The stream from "#424" is disposed by
        ''' LoadAssembly's Using block once its bytes have been copied out.
        ''' </summary>
        Public Shared Function GetText423() As String
            Return Placeholder(423)
        End Function

        Public Shared Function GetText424() As String
            Return Placeholder(424)
        End Function

        ''' <summary>
        ''' The twenty-fourth key, paired with GetText426. If a request flagged Retargetable misses
        ''' here, ResolveAssembly still makes its final Assembly.Load with that name.
        ''' </summary>
        Public Shared Function GetText425() As String
            Return Placeholder(425)
        End Function

        Public Shared Function GetText426() As String
            Return Placeholder(426)
        End Function

        ''' <summary>
        ''' The twenty-fifth key, paired with GetText428. GetFullAssemblyName lowers the culture
        ''' prefix too, so a request with culture "de-DE" gives the key "de-de.#427".
        ''' </summary>
        Public Shared Function GetText427() As String
            Return Placeholder(427)
        End Function

        Public Shared Function GetText428() As String
            Return Placeholder(428)
        End Function

        ''' <summary>
        ''' The twenty-sixth key, paired with GetText430. Lookups run inside SyncLock _lock, and
        ''' after the type initializer the dictionary is only read.
        ''' </summary>
        Public Shared Function GetText429() As String
            Return Placeholder(429)
        End Function

        Public Shared Function GetText430() As String
            Return Placeholder(430)
        End Function

        ''' <summary>
        ''' The twenty-seventh key, paired with GetText432. If Assembly.Load throws on the bytes
        ''' read from "#432", the exception leaves ResolveAssembly before the name is stored in
        ''' _assemblies, so a later request tries this entry again.
        ''' </summary>
        Public Shared Function GetText431() As String
            Return Placeholder(431)
        End Function

        Public Shared Function GetText432() As String
            Return Placeholder(432)
        End Function

        ''' <summary>
        ''' The twenty-eighth key, paired with GetText434. Reading and loading happen while _lock is
        ''' held, so a large image here makes every other thread's resolve wait until StreamToBytes
        ''' and Assembly.Load return.
        ''' </summary>
        Public Shared Function GetText433() As String
            Return Placeholder(433)
        End Function

        Public Shared Function GetText434() As String
            Return Placeholder(434)
        End Function

        ''' <summary>
        ''' The twenty-ninth key, paired with GetText436. A successful load through this entry is
        ''' not recorded in _assemblies; later requests for it are answered by GetLoadedAssembly
        ''' instead.
        ''' </summary>
        Public Shared Function GetText435() As String
            Return Placeholder(435)
        End Function

        Public Shared Function GetText436() As String
            Return Placeholder(436)
        End Function

        ''' <summary>
        ''' The thirtieth key, paired with GetText438. Each successful resolve through it reads the
        ''' resource into a new byte array before calling Assembly.Load.
        ''' </summary>
        Public Shared Function GetText437() As String
            Return Placeholder(437)
        End Function

        Public Shared Function GetText438() As String
            Return Placeholder(438)
        End Function

        ''' <summary>
        ''' The thirty-first key, paired with GetText440. VB evaluates arguments left to right, so
        ''' this key getter runs before its value getter in each Add call.
        ''' </summary>
        Public Shared Function GetText439() As String
            Return Placeholder(439)
        End Function

        Public Shared Function GetText440() As String
            Return Placeholder(440)
        End Function

        ''' <summary>
        ''' The thirty-second key, paired with GetText442. The key is the only link between a
        ''' request name and this resource, so changing it changes which request can reach the
        ''' resource.
        ''' </summary>
        Public Shared Function GetText441() As String
            Return Placeholder(441)
        End Function

        Public Shared Function GetText442() As String
            Return Placeholder(442)
        End Function

        ''' <summary>
        ''' The thirty-third key, paired with GetText444, following the same odd-key, even-value
        ''' pattern as the rest.
        ''' </summary>
        Public Shared Function GetText443() As String
            Return Placeholder(443)
        End Function

        Public Shared Function GetText444() As String
            Return Placeholder(444)
        End Function

        ''' <summary>
        ''' The thirty-fourth and last key, paired with GetText446. The formula holds here too: 377
        ''' + 68 = 445.
        ''' </summary>
        Public Shared Function GetText445() As String
            Return Placeholder(445)
        End Function

        ''' <summary>
        ''' The last value read by AssemblyResolver's static constructor. After this Add the table
        ''' holds 34 entries, keyed "#379" to "#445".
        ''' </summary>
        Public Shared Function GetText446() As String
            Return Placeholder(446)
        End Function

        Public Shared Function GetText450() As String
            Return Placeholder(450)
        End Function

        Public Shared Function GetText451() As String
            Return Placeholder(451)
        End Function

        Public Shared Function GetText452() As String
            Return Placeholder(452)
        End Function

        Public Shared Function GetText453() As String
            Return Placeholder(453)
        End Function

        ''' <summary>
        ''' The status code 401 stored as text rather than as a number. It equals
        ''' CInt(HttpStatusCode.Unauthorized).ToString(), so an Integer status must be converted
        ''' before it is compared with this value.
        ''' </summary>
        Public Shared Function GetText454() As String
            Return "401"
        End Function

        ''' <summary>
        ''' The reason phrase HTTP pairs with 401, which is also the name of
        ''' HttpStatusCode.Unauthorized, whose ToString() returns exactly this text. An ordinal
        ''' comparison with "unauthorized" is False.
        ''' </summary>
        Public Shared Function GetText455() As String
            Return "Unauthorized"
        End Function

        Public Shared Function GetText456() As String
            Return Placeholder(456)
        End Function

        Public Shared Function GetText457() As String
            Return Placeholder(457)
        End Function

        Public Shared Function GetText458() As String
            Return Placeholder(458)
        End Function

        Public Shared Function GetText459() As String
            Return Placeholder(459)
        End Function

        Public Shared Function GetText460() As String
            Return "topAccount"
        End Function

        Public Shared Function GetText461() As String
            Return Placeholder(461)
        End Function

        Public Shared Function GetText462() As String
            Return Placeholder(462)
        End Function

        Public Shared Function GetText463() As String
            Return Placeholder(463)
        End Function

        Public Shared Function GetText464() As String
            Return Placeholder(464)
        End Function

        ''' <summary>
        ''' The IPv4 loopback address; IPAddress.Parse on it gives a value equal to
        ''' IPAddress.Loopback. As text it never equals the "localhost" host part of GetText235,
        ''' though both name the local machine.
        ''' </summary>
        Public Shared Function GetText465() As String
            Return "127.0.0.1"
        End Function

        ''' <summary>
        ''' Fixed text with a hyphen and a capital S. Ordinal comparison treats "core-s" or "Core S"
        ''' as different strings.
        ''' </summary>
        Public Shared Function GetText466() As String
            Return "Core-S"
        End Function

        Public Shared Function GetText467() As String
            Return Placeholder(467)
        End Function

        Public Shared Function GetText468() As String
            Return Placeholder(468)
        End Function

        Public Shared Function GetText469() As String
            Return Placeholder(469)
        End Function

        Public Shared Function GetText470() As String
            Return Placeholder(470)
        End Function

        Public Shared Function GetText471() As String
            Return Placeholder(471)
        End Function

        Public Shared Function GetText472() As String
            Return Placeholder(472)
        End Function

        Public Shared Function GetText473() As String
            Return Placeholder(473)
        End Function

        Public Shared Function GetText474() As String
            Return Placeholder(474)
        End Function

        Public Shared Function GetText475() As String
            Return Placeholder(475)
        End Function

        Public Shared Function GetText476() As String
            Return Placeholder(476)
        End Function

        Public Shared Function GetText477() As String
            Return Placeholder(477)
        End Function

        Public Shared Function GetText478() As String
            Return Placeholder(478)
        End Function

        Public Shared Function GetText479() As String
            Return Placeholder(479)
        End Function

        Public Shared Function GetText480() As String
            Return Placeholder(480)
        End Function

        Public Shared Function GetText481() As String
            Return Placeholder(481)
        End Function

        Public Shared Function GetText482() As String
            Return Placeholder(482)
        End Function

        Public Shared Function GetText483() As String
            Return Placeholder(483)
        End Function

        Public Shared Function GetText484() As String
            Return Placeholder(484)
        End Function

        Public Shared Function GetText485() As String
            Return Placeholder(485)
        End Function

        Public Shared Function GetText486() As String
            Return Placeholder(486)
        End Function

        Public Shared Function GetText487() As String
            Return Placeholder(487)
        End Function

        Public Shared Function GetText488() As String
            Return Placeholder(488)
        End Function

        Public Shared Function GetText489() As String
            Return Placeholder(489)
        End Function

        Public Shared Function GetText490() As String
            Return Placeholder(490)
        End Function

        Public Shared Function GetText491() As String
            Return Placeholder(491)
        End Function

        Public Shared Function GetText492() As String
            Return Placeholder(492)
        End Function

        Public Shared Function GetText493() As String
            Return Placeholder(493)
        End Function

        Public Shared Function GetText494() As String
            Return Placeholder(494)
        End Function

        Public Shared Function GetText495() As String
            Return Placeholder(495)
        End Function

        Public Shared Function GetText496() As String
            Return Placeholder(496)
        End Function

        Public Shared Function GetText497() As String
            Return Placeholder(497)
        End Function

        Public Shared Function GetText498() As String
            Return Placeholder(498)
        End Function

        Public Shared Function GetText499() As String
            Return Placeholder(499)
        End Function

        Public Shared Function GetText500() As String
            Return Placeholder(500)
        End Function

        Public Shared Function GetText501() As String
            Return Placeholder(501)
        End Function

        Public Shared Function GetText502() As String
            Return Placeholder(502)
        End Function

        Public Shared Function GetText503() As String
            Return Placeholder(503)
        End Function

        Public Shared Function GetText504() As String
            Return Placeholder(504)
        End Function

        Public Shared Function GetText505() As String
            Return Placeholder(505)
        End Function

        Public Shared Function GetText506() As String
            Return Placeholder(506)
        End Function

        Public Shared Function GetText507() As String
            Return Placeholder(507)
        End Function

        Public Shared Function GetText508() As String
            Return Placeholder(508)
        End Function

        ''' <summary>
        ''' Returns "#509", the highest number in the table and, at four characters, one of the
        ''' longest placeholder results.
        ''' </summary>
        Public Shared Function GetText509() As String
            Return Placeholder(509)
        End Function

    End Class

End Namespace
