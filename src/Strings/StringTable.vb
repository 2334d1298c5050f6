Namespace Strings
''' <summary>
''' The plug-in's texts, by number. They are read once, on first use, from StringTable.xml beside
''' this assembly; this file holds none of them.
''' </summary>
Public Class StringTable
    ''' <summary>
    ''' Cache of every text keyed by its n attribute; it stays Nothing until the first GetString
    ''' call loads the whole file, and later calls read from it without touching the disk again.
    ''' </summary>
    Private Shared table As Dictionary(Of Integer, String)

    ''' <summary>
    ''' Shared lookup behind the numbered getters below, which pass in their own number. On the
    ''' first call it parses the XML and fills the cache. After that it indexes the cache. A number
    ''' with no entry raises KeyNotFoundException from the dictionary rather than returning a
    ''' default, so a getter whose entry is missing from the file fails when it is called, not at
    ''' load time.
    ''' </summary>
    Private Shared Function GetString(ByVal number As Integer) As String
        ' The load happens lazily here, not in a constructor, so a missing or malformed file
        ' surfaces as an exception from whichever getter runs first.
        If table Is Nothing Then
            Dim doc As New Xml.XmlDocument
            ' Whitespace is kept so that InnerText returns leading, trailing and whitespace-only
            ' texts as written. Callers concatenate these texts directly into paths and messages,
            ' so trimming them would change those results.
            doc.PreserveWhitespace = True
            ' The file is looked up in the directory of the assembly that defines StringTable, not
            ' the working directory, so it must be deployed next to that assembly.
            doc.Load(IO.Path.Combine(IO.Path.GetDirectoryName(GetType(StringTable).Assembly.Location), "StringTable.xml"))
            ' Entries go into a local dictionary first and the shared field is set only after the
            ' loop finishes. If parsing fails partway, the cache stays Nothing and the next call
            ' retries the full load instead of serving a half-filled table.
            Dim loaded As New Dictionary(Of Integer, String)
            ' SelectNodes("s") matches only elements named s that are direct children of the root
            ' element. Deeper or differently named elements are ignored, and every match is an
            ' element, so the XmlElement loop variable always casts.
            For Each entry As Xml.XmlElement In doc.DocumentElement.SelectNodes("s")
                ' CInt converts the attribute text, so an empty or non-numeric n throws and aborts
                ' the load. A duplicate n does not throw: the indexer overwrites, so the entry
                ' that comes later in the file wins. For example, an element with n="77" ends up
                ' under key 77 and is what GetString77 returns.
                loaded(CInt(entry.GetAttribute("n"))) = entry.InnerText
            Next
            ' Publishing the fully built dictionary in one assignment means a reader sees either
            ' no cache or a complete one.
            table = loaded
        End If
        ' Indexing, not TryGetValue: an absent number throws instead of yielding Nothing, which
        ' would otherwise flow silently into the concatenations callers build.
        Return table(number)
    End Function

    ''' <summary>
    ''' Like the other getters here, this only forwards its fixed number to GetString. Renumbering
    ''' an entry in the XML therefore changes what the matching getter returns, without any change
    ''' to the code.
    ''' </summary>
    Public Shared Function GetString2() As String
        Return GetString(2)
    End Function

    Public Shared Function GetString10() As String
        Return GetString(10)
    End Function

    ''' <summary>
    ''' Sheetset compares inputs with this text to decide whether a page-setup override, subset
    ''' folder or existing drawing was supplied, and passes it as a subset description, a layout
    ''' name and the ReadDwgFile password. XMLtoDST returns it to signal success, so callers must
    ''' compare its result with this same text.
    ''' </summary>
    Public Shared Function GetString14() As String
        Return GetString(14)
    End Function

    ''' <summary>
    ''' ConvertDST puts this text before the exception message it appends to messages. CleanUp
    ''' writes it both before and after its message on the command line, so it frames both kinds of
    ''' output.
    ''' </summary>
    Public Shared Function GetString18() As String
        Return GetString(18)
    End Function

    ''' <summary>
    ''' ConvertDST cuts the last three characters off the .dst path and appends this text. For
    ''' "C:\p\A.dst" (length 10), Substring(0, 7) gives "C:\p\A.", and this text completes the
    ''' output file name.
    ''' </summary>
    Public Shared Function GetString25() As String
        Return GetString(25)
    End Function

    Public Shared Function GetString39() As String
        Return GetString(39)
    End Function

    Public Shared Function GetString40() As String
        Return GetString(40)
    End Function

    Public Shared Function GetString41() As String
        Return GetString(41)
    End Function

    Public Shared Function GetString42() As String
        Return GetString(42)
    End Function

    Public Shared Function GetString43() As String
        Return GetString(43)
    End Function

    Public Shared Function GetString44() As String
        Return GetString(44)
    End Function

    Public Shared Function GetString45() As String
        Return GetString(45)
    End Function

    Public Shared Function GetString46() As String
        Return GetString(46)
    End Function

    Public Shared Function GetString47() As String
        Return GetString(47)
    End Function

    Public Shared Function GetString48() As String
        Return GetString(48)
    End Function

    Public Shared Function GetString49() As String
        Return GetString(49)
    End Function

    Public Shared Function GetString50() As String
        Return GetString(50)
    End Function

    Public Shared Function GetString51() As String
        Return GetString(51)
    End Function

    Public Shared Function GetString52() As String
        Return GetString(52)
    End Function

    Public Shared Function GetString53() As String
        Return GetString(53)
    End Function

    Public Shared Function GetString54() As String
        Return GetString(54)
    End Function

    Public Shared Function GetString55() As String
        Return GetString(55)
    End Function

    Public Shared Function GetString56() As String
        Return GetString(56)
    End Function

    Public Shared Function GetString57() As String
        Return GetString(57)
    End Function

    Public Shared Function GetString58() As String
        Return GetString(58)
    End Function

    Public Shared Function GetString59() As String
        Return GetString(59)
    End Function

    Public Shared Function GetString60() As String
        Return GetString(60)
    End Function

    Public Shared Function GetString61() As String
        Return GetString(61)
    End Function

    Public Shared Function GetString62() As String
        Return GetString(62)
    End Function

    Public Shared Function GetString63() As String
        Return GetString(63)
    End Function

    Public Shared Function GetString64() As String
        Return GetString(64)
    End Function

    Public Shared Function GetString65() As String
        Return GetString(65)
    End Function

    Public Shared Function GetString66() As String
        Return GetString(66)
    End Function

    Public Shared Function GetString67() As String
        Return GetString(67)
    End Function

    Public Shared Function GetString68() As String
        Return GetString(68)
    End Function

    Public Shared Function GetString69() As String
        Return GetString(69)
    End Function

    Public Shared Function GetString70() As String
        Return GetString(70)
    End Function

    Public Shared Function GetString71() As String
        Return GetString(71)
    End Function

    Public Shared Function GetString72() As String
        Return GetString(72)
    End Function

    Public Shared Function GetString73() As String
        Return GetString(73)
    End Function

    Public Shared Function GetString74() As String
        Return GetString(74)
    End Function

    Public Shared Function GetString75() As String
        Return GetString(75)
    End Function

    Public Shared Function GetString76() As String
        Return GetString(76)
    End Function

    ''' <summary>
    ''' Sheetset uses this text both to join folders to names when building paths and as the
    ''' delimiter that CreateSubSet splits subset names on, with empty pieces dropped. Changing it
    ''' affects path building and subset nesting together.
    ''' </summary>
    Public Shared Function GetString77() As String
        Return GetString(77)
    End Function

    Public Shared Function GetString78() As String
        Return GetString(78)
    End Function

    Public Shared Function GetString79() As String
        Return GetString(79)
    End Function

    Public Shared Function GetString95() As String
        Return GetString(95)
    End Function

    ''' <summary>
    ''' CreateSheetSet appends this text after the sheet set name to form the file path, but only
    ''' when the folder argument does not already end with GetString189.
    ''' </summary>
    Public Shared Function GetString105() As String
        Return GetString(105)
    End Function

    Public Shared Function GetString108() As String
        Return GetString(108)
    End Function

    Public Shared Function GetString109() As String
        Return GetString(109)
    End Function

    Public Shared Function GetString112() As String
        Return GetString(112)
    End Function

    Public Shared Function GetString114() As String
        Return GetString(114)
    End Function

    ''' <summary>
    ''' AddSheet appends this text to the file name to build the path of a drawing it creates from
    ''' the template layout.
    ''' </summary>
    Public Shared Function GetString117() As String
        Return GetString(117)
    End Function

    Public Shared Function GetString124() As String
        Return GetString(124)
    End Function

    Public Shared Function GetString125() As String
        Return GetString(125)
    End Function

    Public Shared Function GetString130() As String
        Return GetString(130)
    End Function

    Public Shared Function GetString131() As String
        Return GetString(131)
    End Function

    Public Shared Function GetString132() As String
        Return GetString(132)
    End Function

    Public Shared Function GetString133() As String
        Return GetString(133)
    End Function

    Public Shared Function GetString134() As String
        Return GetString(134)
    End Function

    Public Shared Function GetString135() As String
        Return GetString(135)
    End Function

    Public Shared Function GetString136() As String
        Return GetString(136)
    End Function

    Public Shared Function GetString137() As String
        Return GetString(137)
    End Function

    Public Shared Function GetString138() As String
        Return GetString(138)
    End Function

    Public Shared Function GetString139() As String
        Return GetString(139)
    End Function

    Public Shared Function GetString140() As String
        Return GetString(140)
    End Function

    Public Shared Function GetString141() As String
        Return GetString(141)
    End Function

    Public Shared Function GetString142() As String
        Return GetString(142)
    End Function

    Public Shared Function GetString143() As String
        Return GetString(143)
    End Function

    Public Shared Function GetString144() As String
        Return GetString(144)
    End Function

    Public Shared Function GetString145() As String
        Return GetString(145)
    End Function

    Public Shared Function GetString147() As String
        Return GetString(147)
    End Function

    Public Shared Function GetString149() As String
        Return GetString(149)
    End Function

    ''' <summary>
    ''' This text closes the message of the exception MakeDrawing throws when CopyLayout reports
    ''' failure. The message reads GetString312, the template layout, GetString313, the template
    ''' file, then this text.
    ''' </summary>
    Public Shared Function GetString152() As String
        Return GetString(152)
    End Function

    Public Shared Function GetString153() As String
        Return GetString(153)
    End Function

    Public Shared Function GetString154() As String
        Return GetString(154)
    End Function

    Public Shared Function GetString155() As String
        Return GetString(155)
    End Function

    Public Shared Function GetString156() As String
        Return GetString(156)
    End Function

    Public Shared Function GetString157() As String
        Return GetString(157)
    End Function

    Public Shared Function GetString158() As String
        Return GetString(158)
    End Function

    Public Shared Function GetString159() As String
        Return GetString(159)
    End Function

    Public Shared Function GetString160() As String
        Return GetString(160)
    End Function

    Public Shared Function GetString161() As String
        Return GetString(161)
    End Function

    Public Shared Function GetString162() As String
        Return GetString(162)
    End Function

    Public Shared Function GetString163() As String
        Return GetString(163)
    End Function

    Public Shared Function GetString164() As String
        Return GetString(164)
    End Function

    Public Shared Function GetString165() As String
        Return GetString(165)
    End Function

    Public Shared Function GetString166() As String
        Return GetString(166)
    End Function

    Public Shared Function GetString167() As String
        Return GetString(167)
    End Function

    Public Shared Function GetString168() As String
        Return GetString(168)
    End Function

    Public Shared Function GetString169() As String
        Return GetString(169)
    End Function

    Public Shared Function GetString170() As String
        Return GetString(170)
    End Function

    Public Shared Function GetString171() As String
        Return GetString(171)
    End Function

    Public Shared Function GetString172() As String
        Return GetString(172)
    End Function

    Public Shared Function GetString173() As String
        Return GetString(173)
    End Function

    Public Shared Function GetString174() As String
        Return GetString(174)
    End Function

    Public Shared Function GetString175() As String
        Return GetString(175)
    End Function

    Public Shared Function GetString176() As String
        Return GetString(176)
    End Function

    Public Shared Function GetString177() As String
        Return GetString(177)
    End Function

    Public Shared Function GetString178() As String
        Return GetString(178)
    End Function

    Public Shared Function GetString179() As String
        Return GetString(179)
    End Function

    Public Shared Function GetString180() As String
        Return GetString(180)
    End Function

    Public Shared Function GetString181() As String
        Return GetString(181)
    End Function

    Public Shared Function GetString182() As String
        Return GetString(182)
    End Function

    Public Shared Function GetString183() As String
        Return GetString(183)
    End Function

    Public Shared Function GetString184() As String
        Return GetString(184)
    End Function

    Public Shared Function GetString185() As String
        Return GetString(185)
    End Function

    Public Shared Function GetString186() As String
        Return GetString(186)
    End Function

    Public Shared Function GetString187() As String
        Return GetString(187)
    End Function

    Public Shared Function GetString188() As String
        Return GetString(188)
    End Function

    ''' <summary>
    ''' CreateSheetSet tests whether the folder's upper-cased text ends with this text. The
    ''' comparison is ordinal and case-sensitive after ToUpper, so an entry with lower-case letters
    ''' here would never match, and every folder would get a name and GetString105 appended.
    ''' </summary>
    Public Shared Function GetString189() As String
        Return GetString(189)
    End Function

    Public Shared Function GetString190() As String
        Return GetString(190)
    End Function

    Public Shared Function GetString191() As String
        Return GetString(191)
    End Function

    Public Shared Function GetString192() As String
        Return GetString(192)
    End Function

    Public Shared Function GetString193() As String
        Return GetString(193)
    End Function

    Public Shared Function GetString194() As String
        Return GetString(194)
    End Function

    Public Shared Function GetString195() As String
        Return GetString(195)
    End Function

    Public Shared Function GetString196() As String
        Return GetString(196)
    End Function

    Public Shared Function GetString197() As String
        Return GetString(197)
    End Function

    Public Shared Function GetString198() As String
        Return GetString(198)
    End Function

    Public Shared Function GetString199() As String
        Return GetString(199)
    End Function

    Public Shared Function GetString200() As String
        Return GetString(200)
    End Function

    Public Shared Function GetString201() As String
        Return GetString(201)
    End Function

    Public Shared Function GetString202() As String
        Return GetString(202)
    End Function

    Public Shared Function GetString203() As String
        Return GetString(203)
    End Function

    Public Shared Function GetString204() As String
        Return GetString(204)
    End Function

    Public Shared Function GetString205() As String
        Return GetString(205)
    End Function

    Public Shared Function GetString206() As String
        Return GetString(206)
    End Function

    Public Shared Function GetString207() As String
        Return GetString(207)
    End Function

    Public Shared Function GetString208() As String
        Return GetString(208)
    End Function

    Public Shared Function GetString209() As String
        Return GetString(209)
    End Function

    Public Shared Function GetString210() As String
        Return GetString(210)
    End Function

    Public Shared Function GetString211() As String
        Return GetString(211)
    End Function

    Public Shared Function GetString212() As String
        Return GetString(212)
    End Function

    Public Shared Function GetString213() As String
        Return GetString(213)
    End Function

    Public Shared Function GetString214() As String
        Return GetString(214)
    End Function

    Public Shared Function GetString215() As String
        Return GetString(215)
    End Function

    Public Shared Function GetString216() As String
        Return GetString(216)
    End Function

    Public Shared Function GetString217() As String
        Return GetString(217)
    End Function

    Public Shared Function GetString218() As String
        Return GetString(218)
    End Function

    Public Shared Function GetString219() As String
        Return GetString(219)
    End Function

    Public Shared Function GetString220() As String
        Return GetString(220)
    End Function

    Public Shared Function GetString221() As String
        Return GetString(221)
    End Function

    Public Shared Function GetString222() As String
        Return GetString(222)
    End Function

    Public Shared Function GetString223() As String
        Return GetString(223)
    End Function

    Public Shared Function GetString224() As String
        Return GetString(224)
    End Function

    Public Shared Function GetString225() As String
        Return GetString(225)
    End Function

    Public Shared Function GetString226() As String
        Return GetString(226)
    End Function

    Public Shared Function GetString227() As String
        Return GetString(227)
    End Function

    Public Shared Function GetString228() As String
        Return GetString(228)
    End Function

    Public Shared Function GetString229() As String
        Return GetString(229)
    End Function

    Public Shared Function GetString230() As String
        Return GetString(230)
    End Function

    Public Shared Function GetString231() As String
        Return GetString(231)
    End Function

    Public Shared Function GetString232() As String
        Return GetString(232)
    End Function

    Public Shared Function GetString233() As String
        Return GetString(233)
    End Function

    Public Shared Function GetString234() As String
        Return GetString(234)
    End Function

    Public Shared Function GetString235() As String
        Return GetString(235)
    End Function

    Public Shared Function GetString236() As String
        Return GetString(236)
    End Function

    Public Shared Function GetString237() As String
        Return GetString(237)
    End Function

    Public Shared Function GetString238() As String
        Return GetString(238)
    End Function

    Public Shared Function GetString239() As String
        Return GetString(239)
    End Function

    Public Shared Function GetString240() As String
        Return GetString(240)
    End Function

    Public Shared Function GetString241() As String
        Return GetString(241)
    End Function

    Public Shared Function GetString242() As String
        Return GetString(242)
    End Function

    Public Shared Function GetString243() As String
        Return GetString(243)
    End Function

    Public Shared Function GetString244() As String
        Return GetString(244)
    End Function

    Public Shared Function GetString245() As String
        Return GetString(245)
    End Function

    Public Shared Function GetString246() As String
        Return GetString(246)
    End Function

    Public Shared Function GetString247() As String
        Return GetString(247)
    End Function

    Public Shared Function GetString248() As String
        Return GetString(248)
    End Function

    Public Shared Function GetString249() As String
        Return GetString(249)
    End Function

    Public Shared Function GetString250() As String
        Return GetString(250)
    End Function

    Public Shared Function GetString251() As String
        Return GetString(251)
    End Function

    Public Shared Function GetString252() As String
        Return GetString(252)
    End Function

    Public Shared Function GetString253() As String
        Return GetString(253)
    End Function

    Public Shared Function GetString254() As String
        Return GetString(254)
    End Function

    Public Shared Function GetString255() As String
        Return GetString(255)
    End Function

    Public Shared Function GetString256() As String
        Return GetString(256)
    End Function

    Public Shared Function GetString257() As String
        Return GetString(257)
    End Function

    Public Shared Function GetString258() As String
        Return GetString(258)
    End Function

    Public Shared Function GetString259() As String
        Return GetString(259)
    End Function

    Public Shared Function GetString260() As String
        Return GetString(260)
    End Function

    Public Shared Function GetString261() As String
        Return GetString(261)
    End Function

    Public Shared Function GetString262() As String
        Return GetString(262)
    End Function

    Public Shared Function GetString263() As String
        Return GetString(263)
    End Function

    Public Shared Function GetString264() As String
        Return GetString(264)
    End Function

    Public Shared Function GetString265() As String
        Return GetString(265)
    End Function

    Public Shared Function GetString266() As String
        Return GetString(266)
    End Function

    Public Shared Function GetString267() As String
        Return GetString(267)
    End Function

    Public Shared Function GetString268() As String
        Return GetString(268)
    End Function

    Public Shared Function GetString269() As String
        Return GetString(269)
    End Function

    Public Shared Function GetString270() As String
        Return GetString(270)
    End Function

    Public Shared Function GetString271() As String
        Return GetString(271)
    End Function

    Public Shared Function GetString272() As String
        Return GetString(272)
    End Function

    Public Shared Function GetString273() As String
        Return GetString(273)
    End Function

    Public Shared Function GetString274() As String
        Return GetString(274)
    End Function

    Public Shared Function GetString275() As String
        Return GetString(275)
    End Function

    Public Shared Function GetString276() As String
        Return GetString(276)
    End Function

    Public Shared Function GetString277() As String
        Return GetString(277)
    End Function

    Public Shared Function GetString278() As String
        Return GetString(278)
    End Function

    Public Shared Function GetString279() As String
        Return GetString(279)
    End Function

    Public Shared Function GetString280() As String
        Return GetString(280)
    End Function

    Public Shared Function GetString281() As String
        Return GetString(281)
    End Function

    Public Shared Function GetString282() As String
        Return GetString(282)
    End Function

    Public Shared Function GetString283() As String
        Return GetString(283)
    End Function

    ''' <summary>
    ''' CreateSubSet puts this text in front of a folder it failed to create. It assigns rather than
    ''' appends to message, so after several failures only the last folder is reported.
    ''' </summary>
    Public Shared Function GetString284() As String
        Return GetString(284)
    End Function

    Public Shared Function GetString285() As String
        Return GetString(285)
    End Function

    Public Shared Function GetString286() As String
        Return GetString(286)
    End Function

    Public Shared Function GetString287() As String
        Return GetString(287)
    End Function

    Public Shared Function GetString288() As String
        Return GetString(288)
    End Function

    Public Shared Function GetString289() As String
        Return GetString(289)
    End Function

    Public Shared Function GetString290() As String
        Return GetString(290)
    End Function

    Public Shared Function GetString291() As String
        Return GetString(291)
    End Function

    Public Shared Function GetString292() As String
        Return GetString(292)
    End Function

    Public Shared Function GetString293() As String
        Return GetString(293)
    End Function

    Public Shared Function GetString294() As String
        Return GetString(294)
    End Function

    Public Shared Function GetString295() As String
        Return GetString(295)
    End Function

    Public Shared Function GetString296() As String
        Return GetString(296)
    End Function

    Public Shared Function GetString297() As String
        Return GetString(297)
    End Function

    Public Shared Function GetString298() As String
        Return GetString(298)
    End Function

    Public Shared Function GetString299() As String
        Return GetString(299)
    End Function

    Public Shared Function GetString300() As String
        Return GetString(300)
    End Function

    Public Shared Function GetString301() As String
        Return GetString(301)
    End Function

    Public Shared Function GetString302() As String
        Return GetString(302)
    End Function

    Public Shared Function GetString303() As String
        Return GetString(303)
    End Function

    Public Shared Function GetString304() As String
        Return GetString(304)
    End Function

    Public Shared Function GetString305() As String
        Return GetString(305)
    End Function

    Public Shared Function GetString306() As String
        Return GetString(306)
    End Function

    Public Shared Function GetString307() As String
        Return GetString(307)
    End Function

    Public Shared Function GetString308() As String
        Return GetString(308)
    End Function

    Public Shared Function GetString309() As String
        Return GetString(309)
    End Function

    Public Shared Function GetString310() As String
        Return GetString(310)
    End Function

    Public Shared Function GetString311() As String
        Return GetString(311)
    End Function

    ''' <summary>
    ''' This text opens the MakeDrawing failure message and is followed directly by the template
    ''' layout name, with no separator added by the code.
    ''' </summary>
    Public Shared Function GetString312() As String
        Return GetString(312)
    End Function

    ''' <summary>
    ''' This text sits between the template layout name and the template file path in the
    ''' MakeDrawing failure message, so it supplies whatever spacing those two values need.
    ''' </summary>
    Public Shared Function GetString313() As String
        Return GetString(313)
    End Function

    Public Shared Function GetString314() As String
        Return GetString(314)
    End Function

    Public Shared Function GetString315() As String
        Return GetString(315)
    End Function

    Public Shared Function GetString316() As String
        Return GetString(316)
    End Function

    Public Shared Function GetString317() As String
        Return GetString(317)
    End Function

    Public Shared Function GetString318() As String
        Return GetString(318)
    End Function

    Public Shared Function GetString319() As String
        Return GetString(319)
    End Function

    Public Shared Function GetString320() As String
        Return GetString(320)
    End Function

    Public Shared Function GetString321() As String
        Return GetString(321)
    End Function

    ''' <summary>
    ''' The last getter follows the same pattern. Adding a text requires both an s element with a
    ''' new n in StringTable.xml and a getter here that passes that number.
    ''' </summary>
    Public Shared Function GetString322() As String
        Return GetString(322)
    End Function
End Class
End Namespace
