Imports System.io

''' <summary>
''' CALC_CRC16 does all the reading and table work. ReadCRC16File and ReadFileBinBlockCRC16 only
''' choose the byte count, and the block version also validates it. None of the three keeps state
''' between calls, so every call rebuilds the table and starts again from offset 0.
''' </summary>
Module CRC16

    ''' <summary>
    ''' CRC-16 over the first Length bytes of the stream, starting from &amp;HFFFF. The result holds
    ''' the high byte in bits 8-15 and the low byte in bits 0-7. A Length of 0 returns &amp;HFFFF
    ''' (65535).
    ''' </summary>
    Public Function CALC_CRC16(fs As IO.FileStream, Length As Long) As Long
        ' Declared with (1), so it has two entries, but only rc(0) is used: each Read call asks
        ' for exactly one byte at offset 0 of this buffer.
        Dim rc(1) As Byte
        ' The 16-bit running register is kept as two separate bytes, so the table results can be
        ' stored without masking. Only at the end are they combined into the Long result.
        Dim crclo, crchi As Byte
        ' Declared with (512), so it holds 513 entries. Entries 0-255 are XORed into the low byte,
        ' and entries 256-511 give the new high byte. Entry 512 is never read, because index is at
        ' most 255.
        Dim crctab(512) As Byte
        ' i is a Long so the loop counter can reach any Length the Long parameter allows. index is
        ' an Integer so it can hold index + 256, up to 511, for the high-half lookup.
        Dim i As Long, index As Integer

        ' Both halves start at &HFF. If no byte is processed, they are combined unchanged into
        ' &HFF * 256 + &HFF = 65535.
        crchi = &HFF
        crclo = &HFF
        ' The table is local and is filled entry by entry on every call. So each CALC_CRC16 call
        ' pays for 512 assignments before reading any data, however small Length is.
        crctab(0) = &H0
        crctab(1) = &HC1
        crctab(2) = &H81
        crctab(3) = &H40
        crctab(4) = &H1
        crctab(5) = &HC0
        crctab(6) = &H80
        crctab(7) = &H41
        crctab(8) = &H1
        crctab(9) = &HC0
        crctab(10) = &H80
        crctab(11) = &H41
        crctab(12) = &H0
        crctab(13) = &HC1
        crctab(14) = &H81
        crctab(15) = &H40
        crctab(16) = &H1
        crctab(17) = &HC0
        crctab(18) = &H80
        crctab(19) = &H41
        crctab(20) = &H0
        crctab(21) = &HC1
        crctab(22) = &H81
        crctab(23) = &H40
        crctab(24) = &H0
        crctab(25) = &HC1
        crctab(26) = &H81
        crctab(27) = &H40
        crctab(28) = &H1
        crctab(29) = &HC0
        crctab(30) = &H80
        crctab(31) = &H41
        crctab(32) = &H1
        crctab(33) = &HC0
        crctab(34) = &H80
        crctab(35) = &H41
        crctab(36) = &H0
        crctab(37) = &HC1
        crctab(38) = &H81
        crctab(39) = &H40
        crctab(40) = &H0
        crctab(41) = &HC1
        crctab(42) = &H81
        crctab(43) = &H40
        crctab(44) = &H1
        crctab(45) = &HC0
        crctab(46) = &H80
        crctab(47) = &H41
        crctab(48) = &H0
        crctab(49) = &HC1
        crctab(50) = &H81
        crctab(51) = &H40
        crctab(52) = &H1
        crctab(53) = &HC0
        crctab(54) = &H80
        crctab(55) = &H41
        crctab(56) = &H1
        crctab(57) = &HC0
        crctab(58) = &H80
        crctab(59) = &H41
        crctab(60) = &H0
        crctab(61) = &HC1
        crctab(62) = &H81
        crctab(63) = &H40
        crctab(64) = &H1
        crctab(65) = &HC0
        crctab(66) = &H80
        crctab(67) = &H41
        crctab(68) = &H0
        crctab(69) = &HC1
        crctab(70) = &H81
        crctab(71) = &H40
        crctab(72) = &H0
        crctab(73) = &HC1
        crctab(74) = &H81
        crctab(75) = &H40
        crctab(76) = &H1
        crctab(77) = &HC0
        crctab(78) = &H80
        crctab(79) = &H41
        crctab(80) = &H0
        crctab(81) = &HC1
        crctab(82) = &H81
        crctab(83) = &H40
        crctab(84) = &H1
        crctab(85) = &HC0
        crctab(86) = &H80
        crctab(87) = &H41
        crctab(88) = &H1
        crctab(89) = &HC0
        crctab(90) = &H80
        crctab(91) = &H41
        crctab(92) = &H0
        crctab(93) = &HC1
        crctab(94) = &H81
        crctab(95) = &H40
        crctab(96) = &H0
        crctab(97) = &HC1
        crctab(98) = &H81
        crctab(99) = &H40
        crctab(100) = &H1
        crctab(101) = &HC0
        crctab(102) = &H80
        crctab(103) = &H41
        crctab(104) = &H1
        crctab(105) = &HC0
        crctab(106) = &H80
        crctab(107) = &H41
        crctab(108) = &H0
        crctab(109) = &HC1
        crctab(110) = &H81
        crctab(111) = &H40
        crctab(112) = &H1
        crctab(113) = &HC0
        crctab(114) = &H80
        crctab(115) = &H41
        crctab(116) = &H0
        crctab(117) = &HC1
        crctab(118) = &H81
        crctab(119) = &H40
        crctab(120) = &H0
        crctab(121) = &HC1
        crctab(122) = &H81
        crctab(123) = &H40
        crctab(124) = &H1
        crctab(125) = &HC0
        crctab(126) = &H80
        crctab(127) = &H41
        crctab(128) = &H1
        crctab(129) = &HC0
        crctab(130) = &H80
        crctab(131) = &H41
        crctab(132) = &H0
        crctab(133) = &HC1
        crctab(134) = &H81
        crctab(135) = &H40
        crctab(136) = &H0
        crctab(137) = &HC1
        crctab(138) = &H81
        crctab(139) = &H40
        crctab(140) = &H1
        crctab(141) = &HC0
        crctab(142) = &H80
        crctab(143) = &H41
        crctab(144) = &H0
        crctab(145) = &HC1
        crctab(146) = &H81
        crctab(147) = &H40
        crctab(148) = &H1
        crctab(149) = &HC0
        crctab(150) = &H80
        crctab(151) = &H41
        crctab(152) = &H1
        crctab(153) = &HC0
        crctab(154) = &H80
        crctab(155) = &H41
        crctab(156) = &H0
        crctab(157) = &HC1
        crctab(158) = &H81
        crctab(159) = &H40
        crctab(160) = &H0
        crctab(161) = &HC1
        crctab(162) = &H81
        crctab(163) = &H40
        crctab(164) = &H1
        crctab(165) = &HC0
        crctab(166) = &H80
        crctab(167) = &H41
        crctab(168) = &H1
        crctab(169) = &HC0
        crctab(170) = &H80
        crctab(171) = &H41
        crctab(172) = &H0
        crctab(173) = &HC1
        crctab(174) = &H81
        crctab(175) = &H40
        crctab(176) = &H1
        crctab(177) = &HC0
        crctab(178) = &H80
        crctab(179) = &H41
        crctab(180) = &H0
        crctab(181) = &HC1
        crctab(182) = &H81
        crctab(183) = &H40
        crctab(184) = &H0
        crctab(185) = &HC1
        crctab(186) = &H81
        crctab(187) = &H40
        crctab(188) = &H1
        crctab(189) = &HC0
        crctab(190) = &H80
        crctab(191) = &H41
        crctab(192) = &H0
        crctab(193) = &HC1
        crctab(194) = &H81
        crctab(195) = &H40
        crctab(196) = &H1
        crctab(197) = &HC0
        crctab(198) = &H80
        crctab(199) = &H41
        crctab(200) = &H1
        crctab(201) = &HC0
        crctab(202) = &H80
        crctab(203) = &H41
        crctab(204) = &H0
        crctab(205) = &HC1
        crctab(206) = &H81
        crctab(207) = &H40
        crctab(208) = &H1
        crctab(209) = &HC0
        crctab(210) = &H80
        crctab(211) = &H41
        crctab(212) = &H0
        crctab(213) = &HC1
        crctab(214) = &H81
        crctab(215) = &H40
        crctab(216) = &H0
        crctab(217) = &HC1
        crctab(218) = &H81
        crctab(219) = &H40
        crctab(220) = &H1
        crctab(221) = &HC0
        crctab(222) = &H80
        crctab(223) = &H41
        crctab(224) = &H1
        crctab(225) = &HC0
        crctab(226) = &H80
        crctab(227) = &H41
        crctab(228) = &H0
        crctab(229) = &HC1
        crctab(230) = &H81
        crctab(231) = &H40
        crctab(232) = &H0
        crctab(233) = &HC1
        crctab(234) = &H81
        crctab(235) = &H40
        crctab(236) = &H1
        crctab(237) = &HC0
        crctab(238) = &H80
        crctab(239) = &H41
        crctab(240) = &H0
        crctab(241) = &HC1
        crctab(242) = &H81
        crctab(243) = &H40
        crctab(244) = &H1
        crctab(245) = &HC0
        crctab(246) = &H80
        crctab(247) = &H41
        crctab(248) = &H1
        crctab(249) = &HC0
        crctab(250) = &H80
        crctab(251) = &H41
        crctab(252) = &H0
        crctab(253) = &HC1
        crctab(254) = &H81
        crctab(255) = &H40
        ' From here on are the entries read through index + 256. Their values become the new crchi
        ' directly, with no XOR against the old register.
        crctab(256) = &H0
        crctab(257) = &HC0
        crctab(258) = &HC1
        crctab(259) = &H1
        crctab(260) = &HC3
        crctab(261) = &H3
        crctab(262) = &H2
        crctab(263) = &HC2
        crctab(264) = &HC6
        crctab(265) = &H6
        crctab(266) = &H7
        crctab(267) = &HC7
        crctab(268) = &H5
        crctab(269) = &HC5
        crctab(270) = &HC4
        crctab(271) = &H4
        crctab(272) = &HCC
        crctab(273) = &HC
        crctab(274) = &HD
        crctab(275) = &HCD
        crctab(276) = &HF
        crctab(277) = &HCF
        crctab(278) = &HCE
        crctab(279) = &HE
        crctab(280) = &HA
        crctab(281) = &HCA
        crctab(282) = &HCB
        crctab(283) = &HB
        crctab(284) = &HC9
        crctab(285) = &H9
        crctab(286) = &H8
        crctab(287) = &HC8
        crctab(288) = &HD8
        crctab(289) = &H18
        crctab(290) = &H19
        crctab(291) = &HD9
        crctab(292) = &H1B
        crctab(293) = &HDB
        crctab(294) = &HDA
        crctab(295) = &H1A
        crctab(296) = &H1E
        crctab(297) = &HDE
        crctab(298) = &HDF
        crctab(299) = &H1F
        crctab(300) = &HDD
        crctab(301) = &H1D
        crctab(302) = &H1C
        crctab(303) = &HDC
        crctab(304) = &H14
        crctab(305) = &HD4
        crctab(306) = &HD5
        crctab(307) = &H15
        crctab(308) = &HD7
        crctab(309) = &H17
        crctab(310) = &H16
        crctab(311) = &HD6
        crctab(312) = &HD2
        crctab(313) = &H12
        crctab(314) = &H13
        crctab(315) = &HD3
        crctab(316) = &H11
        crctab(317) = &HD1
        crctab(318) = &HD0
        crctab(319) = &H10
        crctab(320) = &HF0
        crctab(321) = &H30
        crctab(322) = &H31
        crctab(323) = &HF1
        crctab(324) = &H33
        crctab(325) = &HF3
        crctab(326) = &HF2
        crctab(327) = &H32
        crctab(328) = &H36
        crctab(329) = &HF6
        crctab(330) = &HF7
        crctab(331) = &H37
        crctab(332) = &HF5
        crctab(333) = &H35
        crctab(334) = &H34
        crctab(335) = &HF4
        crctab(336) = &H3C
        crctab(337) = &HFC
        crctab(338) = &HFD
        crctab(339) = &H3D
        crctab(340) = &HFF
        crctab(341) = &H3F
        crctab(342) = &H3E
        crctab(343) = &HFE
        crctab(344) = &HFA
        crctab(345) = &H3A
        crctab(346) = &H3B
        crctab(347) = &HFB
        crctab(348) = &H39
        crctab(349) = &HF9
        crctab(350) = &HF8
        crctab(351) = &H38
        crctab(352) = &H28
        crctab(353) = &HE8
        crctab(354) = &HE9
        crctab(355) = &H29
        crctab(356) = &HEB
        crctab(357) = &H2B
        crctab(358) = &H2A
        crctab(359) = &HEA
        crctab(360) = &HEE
        crctab(361) = &H2E
        crctab(362) = &H2F
        crctab(363) = &HEF
        crctab(364) = &H2D
        crctab(365) = &HED
        crctab(366) = &HEC
        crctab(367) = &H2C
        crctab(368) = &HE4
        crctab(369) = &H24
        crctab(370) = &H25
        crctab(371) = &HE5
        crctab(372) = &H27
        crctab(373) = &HE7
        crctab(374) = &HE6
        crctab(375) = &H26
        crctab(376) = &H22
        crctab(377) = &HE2
        crctab(378) = &HE3
        crctab(379) = &H23
        crctab(380) = &HE1
        crctab(381) = &H21
        crctab(382) = &H20
        crctab(383) = &HE0
        crctab(384) = &HA0
        crctab(385) = &H60
        crctab(386) = &H61
        crctab(387) = &HA1
        crctab(388) = &H63
        crctab(389) = &HA3
        crctab(390) = &HA2
        crctab(391) = &H62
        crctab(392) = &H66
        crctab(393) = &HA6
        crctab(394) = &HA7
        crctab(395) = &H67
        crctab(396) = &HA5
        crctab(397) = &H65
        crctab(398) = &H64
        crctab(399) = &HA4
        crctab(400) = &H6C
        crctab(401) = &HAC
        crctab(402) = &HAD
        crctab(403) = &H6D
        crctab(404) = &HAF
        crctab(405) = &H6F
        crctab(406) = &H6E
        crctab(407) = &HAE
        crctab(408) = &HAA
        crctab(409) = &H6A
        crctab(410) = &H6B
        crctab(411) = &HAB
        crctab(412) = &H69
        crctab(413) = &HA9
        crctab(414) = &HA8
        crctab(415) = &H68
        crctab(416) = &H78
        crctab(417) = &HB8
        crctab(418) = &HB9
        crctab(419) = &H79
        crctab(420) = &HBB
        crctab(421) = &H7B
        crctab(422) = &H7A
        crctab(423) = &HBA
        crctab(424) = &HBE
        crctab(425) = &H7E
        crctab(426) = &H7F
        crctab(427) = &HBF
        crctab(428) = &H7D
        crctab(429) = &HBD
        crctab(430) = &HBC
        crctab(431) = &H7C
        crctab(432) = &HB4
        crctab(433) = &H74
        crctab(434) = &H75
        crctab(435) = &HB5
        crctab(436) = &H77
        crctab(437) = &HB7
        crctab(438) = &HB6
        crctab(439) = &H76
        crctab(440) = &H72
        crctab(441) = &HB2
        crctab(442) = &HB3
        crctab(443) = &H73
        crctab(444) = &HB1
        crctab(445) = &H71
        crctab(446) = &H70
        crctab(447) = &HB0
        crctab(448) = &H50
        crctab(449) = &H90
        crctab(450) = &H91
        crctab(451) = &H51
        crctab(452) = &H93
        crctab(453) = &H53
        crctab(454) = &H52
        crctab(455) = &H92
        crctab(456) = &H96
        crctab(457) = &H56
        crctab(458) = &H57
        crctab(459) = &H97
        crctab(460) = &H55
        crctab(461) = &H95
        crctab(462) = &H94
        crctab(463) = &H54
        crctab(464) = &H9C
        crctab(465) = &H5C
        crctab(466) = &H5D
        crctab(467) = &H9D
        crctab(468) = &H5F
        crctab(469) = &H9F
        crctab(470) = &H9E
        crctab(471) = &H5E
        crctab(472) = &H5A
        crctab(473) = &H9A
        crctab(474) = &H9B
        crctab(475) = &H5B
        crctab(476) = &H99
        crctab(477) = &H59
        crctab(478) = &H58
        crctab(479) = &H98
        crctab(480) = &H88
        crctab(481) = &H48
        crctab(482) = &H49
        crctab(483) = &H89
        crctab(484) = &H4B
        crctab(485) = &H8B
        crctab(486) = &H8A
        crctab(487) = &H4A
        crctab(488) = &H4E
        crctab(489) = &H8E
        crctab(490) = &H8F
        crctab(491) = &H4F
        crctab(492) = &H8D
        crctab(493) = &H4D
        crctab(494) = &H4C
        crctab(495) = &H8C
        crctab(496) = &H44
        crctab(497) = &H84
        crctab(498) = &H85
        crctab(499) = &H45
        crctab(500) = &H87
        crctab(501) = &H47
        crctab(502) = &H46
        crctab(503) = &H86
        crctab(504) = &H82
        crctab(505) = &H42
        crctab(506) = &H43
        crctab(507) = &H83
        crctab(508) = &H41
        crctab(509) = &H81
        crctab(510) = &H80
        crctab(511) = &H40


        ' The stream is always rewound, so the CRC covers bytes from offset 0 whatever the
        ' stream's earlier position was.
        fs.Seek(0, IO.SeekOrigin.Begin)

        ' With a Length of 0 or any negative value, the For loop body never runs and the register
        ' keeps its starting value. Otherwise there is exactly one iteration, and one byte read,
        ' per counted byte.
        For i = 1 To Length

            ' The count returned by Read is not checked. Both callers in this module keep Length
            ' at or below fs.Length, and the loop starts right after rewinding to offset 0.
            fs.Read(rc, 0, 1)
            ' crclo and the byte read are both 0-255, so index stays within 0-255 and index + 256
            ' stays within 256-511.
            index = crclo Xor rc(0)
            ' The new low byte is the old high byte XOR the low half of the table, and the new
            ' high byte comes straight from the high half. Both lookups must use the same index,
            ' taken before crclo is overwritten.
            crclo = crchi Xor crctab(index)
            ' Worked trace for a single &H00 byte from the start state: index = &HFF Xor &H00 =
            ' 255, crclo = &HFF Xor crctab(255) = &HFF Xor &H40 = &HBF, and crchi = crctab(511) =
            ' &H40. The final result is &H40 * 256 + &HBF = &H40BF (16575).
            crchi = crctab(index + 256)

        Next i

        ' The result is crchi * 256 + crclo. For example, crchi = &H12 and crclo = &H34 give
        ' &H1234 (4660).
        CALC_CRC16 = crchi
        ' CALC_CRC16 already holds crchi widened to a Long, so this multiplication is done in
        ' Long. The result always lies in 0 to 65535 and is never negative.
        CALC_CRC16 = CALC_CRC16 * 256
        ' Adding crclo fills bits 0-7, which the multiplication left at zero, so the addition
        ' cannot carry into the high byte.
        CALC_CRC16 += crclo

    End Function


    ''' <summary>
    ''' Covers the whole file, from offset 0 to fs.Length - 1.
    ''' </summary>
    Public Function ReadCRC16File(fs As IO.FileStream) As Long

        ' Passing fs.Length makes the loop read every byte once, so an empty file returns 65535.
        ' Because CALC_CRC16 rewinds first, the stream position on entry does not matter.
        ' Afterwards the position is wherever the last read left it.
        ReadCRC16File = CALC_CRC16(fs, fs.Length)

    End Function


    ''' <summary>
    ''' Both addresses are inclusive, so 0 to 1023 gives a Length of 1024. The CRC is taken over
    ''' that many bytes from the start of the stream, so Initial_adr affects only the count. If
    ''' End_adr is below Initial_adr, or the count is more than the file holds, the function
    ''' returns False and leaves check_fichero unchanged.
    ''' </summary>
    Public Function ReadFileBinBlockCRC16(fs As IO.FileStream, Initial_adr As Long, End_adr As Long, ByRef check_fichero As Long) As Boolean

        ' This is a byte count rather than an address. It is passed straight to CALC_CRC16 as its
        ' Length.
        Dim Length As Long

        ' The + 1 makes both ends inclusive. For example, Initial_adr = 100 and End_adr = 199 give
        ' 100, so the CRC covers offsets 0 to 99, not 100 to 199. Equal addresses give 1, and
        ' End_adr one below Initial_adr gives 0.
        Length = End_adr - Initial_adr + 1

        ' Length > 0 rejects reversed or empty ranges, which would otherwise produce 65535 as if
        ' valid. Length <= fs.Length is needed because counting starts at offset 0. For a
        ' 1000-byte file, 0 to 999 passes, but 0 to 1000 gives 1001 and fails. VB's And evaluates
        ' both sides, so fs.Length is read even when the first test already fails.
        If (Length > 0) And (Length <= fs.Length) Then

            ' check_fichero is assigned only on this path. A caller that tests the return value
            ' can tell whether the ByRef argument was refreshed or still holds its earlier value.
            check_fichero = CALC_CRC16(fs, Length)

            ' True means check_fichero now holds a value in 0 to 65535 for the requested count.
            Return True
        Else
            ' False is returned without touching the stream. No seek or read happens on this path,
            ' so the stream position is unchanged.
            Return False
        End If

    End Function


End Module
