Imports AlreTor
Imports System.Runtime.InteropServices

Namespace Global.hd
<StructLayout(LayoutKind.Auto, CharSet:=CharSet.Auto)>
Partial Friend Class ij
    ''' <summary>
    ''' Each TextN accessor returns the text held in StringBytes at a fixed byte offset and byte
    ''' count. It decodes that text on the first call and afterwards returns the copy kept in
    ''' StringCache at index N. Every member here is Shared, so the StructLayout attribute, which
    ''' governs instance field layout, has no bearing on how these two arrays are stored.
    ''' StringBytes must be assigned before any accessor runs, or the decode throws
    ''' NullReferenceException. The entries lie back to back in index order, and every offset equals
    ''' the previous offset plus the previous count. For example, Text1 covers bytes 0 to 8, so
    ''' Text2 starts at 9, and 9 + 13 puts Text3 at 22. The last entry, Text373, starts at 11886 and
    ''' reads one byte, so the block must hold at least 11887 bytes. With a shorter array, every
    ''' accessor whose range runs past the end throws ArgumentOutOfRangeException from GetString.
    ''' </summary>
    Friend Shared StringBytes As Byte()
    ''' <summary>
    ''' StringCache needs at least 374 slots, one for each index from 0 to 373. A slot holding
    ''' Nothing means that entry has not been decoded yet. A shorter array makes each accessor whose
    ''' index lies past its end throw IndexOutOfRangeException. A slot that already holds a value is
    ''' returned as it is, without being checked against the bytes.
    ''' </summary>
    Friend Shared StringCache As String()
    ''' <summary>
    ''' Decodes count bytes starting at offset as UTF-8, then stores the result at index before
    ''' returning it. Counts are bytes, not characters. A character outside ASCII takes 2 to 4
    ''' bytes, so the returned string can be shorter than count. Encoding.UTF8 does not throw on
    ''' invalid or cut-off byte sequences; it turns them into the replacement character U+FFFD, so a
    ''' wrong offset or count shows up as garbled text rather than as an exception.
    ''' </summary>
    Private Shared Function DecodeString(ByVal index As Int32, ByVal offset As Int32, ByVal count As Int32) As String
        ' GetString checks offset and count against the length of StringBytes before it decodes
        ' anything. A negative value, or a range whose end runs past the last byte, throws
        ' ArgumentOutOfRangeException at this point. The store below then never runs and the slot
        ' stays Nothing, so the next call to that accessor decodes again and fails again in the
        ' same way.
        Dim value = System.Text.Encoding.UTF8.GetString(StringBytes, offset, count)
        ' This store runs on every call that gets this far. If two threads ask for the same
        ' uncached entry at once, both can decode and both can store. Each caller gets equal text,
        ' though not necessarily the same instance, and the later store is the one left in the
        ' slot.
        StringCache(index) = value
        ' The method returns its own local value and does not read the slot again. A caller
        ' therefore gets the text it decoded itself, even when another thread has written its own
        ' copy into the same slot in the meantime.
        Return value
    End Function
    ''' <summary>
    ''' The binary If evaluates the DecodeString call only when the cache slot is Nothing, so in
    ''' single-threaded use each slot is decoded at most once. The index passed to DecodeString must
    ''' equal the accessor's own number. A different index would put this text into another
    ''' accessor's slot, and that accessor would then return it from then on.
    ''' </summary>
    Public Shared Function Text0() As String
        ' A zero count decodes to a zero-length string. That string is not Nothing, so it is
        ' cached and reused like any other entry. Text0 and Text1 both start at offset 0 without
        ' overlapping, because Text0 reads no bytes.
        Return If(StringCache(0), DecodeString(0, 0, 0))
    End Function
    ''' <summary>
    ''' The first call reads bytes 0 to 8 only if StringCache(1) is still Nothing. If other code has
    ''' already written a string into that slot, Text1 returns that string as it stands and never
    ''' touches StringBytes.
    ''' </summary>
    Public Shared Function Text1() As String
        ' Reads the nine bytes 0 through 8, which is why Text2 starts at 9.
        Return If(StringCache(1), DecodeString(1, 0, 9))
    End Function
    ''' <summary>
    ''' Once slot 2 holds a string, nothing in this class writes to it again, except a later
    ''' DecodeString call made with index 2. Only Text2 passes that index.
    ''' </summary>
    Public Shared Function Text2() As String
        Return If(StringCache(2), DecodeString(2, 9, 13))
    End Function
    Public Shared Function Text3() As String
        ' A one-byte entry gives one character only when that byte is below 0x80. A single byte at
        ' 0x80 or above is not valid UTF-8 on its own and decodes to U+FFFD.
        Return If(StringCache(3), DecodeString(3, 22, 1))
    End Function
    ''' <summary>
    ''' Text4 and Text5 are both two bytes long, at 23 and 25, so together they cover bytes 23 to
    ''' 26, and Text6 begins at 27. Two bytes decode to one character when they form a single UTF-8
    ''' sequence, and to two characters when both are ASCII.
    ''' </summary>
    Public Shared Function Text4() As String
        Return If(StringCache(4), DecodeString(4, 23, 2))
    End Function
    ''' <summary>
    ''' Replacing StringBytes after this accessor has run does not change what it returns. Slot 5
    ''' keeps the earlier text until StringCache itself is cleared or replaced, and only accessors
    ''' whose slots are still Nothing see the new bytes.
    ''' </summary>
    Public Shared Function Text5() As String
        Return If(StringCache(5), DecodeString(5, 25, 2))
    End Function
    ''' <summary>
    ''' The cache slots hold string references, and .NET writes a reference in one step. A thread
    ''' that reads a slot while another stores into it therefore sees either Nothing or a whole
    ''' string, never part of one.
    ''' </summary>
    Public Shared Function Text6() As String
        ' This is the longest entry in the block. 27 + 288 = 315, which is the offset of Text7.
        ' Changing this count without shifting every later offset by the same amount would make
        ' neighbouring entries overlap or leave bytes that no accessor reads.
        Return If(StringCache(6), DecodeString(6, 27, 288))
    End Function
    Public Shared Function Text7() As String
        Return If(StringCache(7), DecodeString(7, 315, 2))
    End Function
    Public Shared Function Text8() As String
        ' Forty bytes from 317 end at byte 356, so 317 + 40 = 357 is the offset Text9 uses.
        Return If(StringCache(8), DecodeString(8, 317, 40))
    End Function
    Public Shared Function Text9() As String
        ' Text9 reads 101 bytes, from 357 through 457, and 357 + 101 = 458 is where Text10 starts.
        Return If(StringCache(9), DecodeString(9, 357, 101))
    End Function
    Public Shared Function Text10() As String
        ' When StringCache(10) is not Nothing, the binary If skips DecodeString entirely and
        ' StringBytes is never read. A cached entry therefore keeps returning its text even if
        ' StringBytes is later set to Nothing or to a shorter array.
        Return If(StringCache(10), DecodeString(10, 458, 24))
    End Function
    Public Shared Function Text11() As String
        ' Text11 covers 482 to 535, and 482 + 54 = 536 gives Text12's offset.
        Return If(StringCache(11), DecodeString(11, 482, 54))
    End Function
    Public Shared Function Text12() As String
        Return If(StringCache(12), DecodeString(12, 536, 36))
    End Function
    Public Shared Function Text13() As String
        ' Assigning StringCache a fresh 374-slot array resets every entry to Nothing, so each
        ' accessor decodes from StringBytes again on its next call. Text13 would then reread bytes
        ' 572 to 669, and 572 + 98 = 670 is Text14's start.
        Return If(StringCache(13), DecodeString(13, 572, 98))
    End Function
    Public Shared Function Text14() As String
        Return If(StringCache(14), DecodeString(14, 670, 54))
    End Function
    Public Shared Function Text15() As String
        ' Eight bytes from 724 end at 731, so Text16 begins at 732. Text14 before it ends at 670 +
        ' 54 = 724.
        Return If(StringCache(15), DecodeString(15, 724, 8))
    End Function
    Public Shared Function Text16() As String
        Return If(StringCache(16), DecodeString(16, 732, 62))
    End Function
    Public Shared Function Text17() As String
        Return If(StringCache(17), DecodeString(17, 794, 43))
    End Function
    Public Shared Function Text18() As String
        ' Text18 reads 104 bytes from 837, and 837 + 104 = 941, the offset where Text19 begins.
        Return If(StringCache(18), DecodeString(18, 837, 104))
    End Function
    Public Shared Function Text19() As String
        ' 941 + 184 = 1125, where Text20 begins.
        Return If(StringCache(19), DecodeString(19, 941, 184))
    End Function
    Public Shared Function Text20() As String
        ' Text20 covers 1125 to 1277, and 1125 + 153 = 1278 is Text21's offset.
        Return If(StringCache(20), DecodeString(20, 1125, 153))
    End Function
    Public Shared Function Text21() As String
        Return If(StringCache(21), DecodeString(21, 1278, 96))
    End Function
    Public Shared Function Text22() As String
        ' Text22 and Text23 both read 78 bytes, but from different ranges, 1374 to 1451 and 1452
        ' to 1529. Equal counts say nothing about whether the two decoded strings are equal.
        Return If(StringCache(22), DecodeString(22, 1374, 78))
    End Function
    Public Shared Function Text23() As String
        Return If(StringCache(23), DecodeString(23, 1452, 78))
    End Function
    Public Shared Function Text24() As String
        Return If(StringCache(24), DecodeString(24, 1530, 109))
    End Function
    Public Shared Function Text25() As String
        ' Text25 reads 177 bytes from 1639, so 1639 + 177 = 1816, the offset of Text26.
        Return If(StringCache(25), DecodeString(25, 1639, 177))
    End Function
    Public Shared Function Text26() As String
        Return If(StringCache(26), DecodeString(26, 1816, 99))
    End Function
    Public Shared Function Text27() As String
        Return If(StringCache(27), DecodeString(27, 1915, 107))
    End Function
    Public Shared Function Text28() As String
        Return If(StringCache(28), DecodeString(28, 2022, 44))
    End Function
    Public Shared Function Text29() As String
        ' Text29 spans 198 bytes, from 2066 through 2263, and 2066 + 198 = 2264 is where Text30
        ' begins.
        Return If(StringCache(29), DecodeString(29, 2066, 198))
    End Function
    Public Shared Function Text30() As String
        Return If(StringCache(30), DecodeString(30, 2264, 92))
    End Function
    Public Shared Function Text31() As String
        Return If(StringCache(31), DecodeString(31, 2356, 8))
    End Function
    Public Shared Function Text32() As String
        ' Text32 ends at byte 2369. Text33 and Text34 then take one byte each, at 2370 and 2371,
        ' and Text35 takes two bytes at 2372, so Text36 starts at 2374.
        Return If(StringCache(32), DecodeString(32, 2364, 6))
    End Function
    Public Shared Function Text33() As String
        Return If(StringCache(33), DecodeString(33, 2370, 1))
    End Function
    Public Shared Function Text34() As String
        Return If(StringCache(34), DecodeString(34, 2371, 1))
    End Function
    Public Shared Function Text35() As String
        Return If(StringCache(35), DecodeString(35, 2372, 2))
    End Function
    Public Shared Function Text36() As String
        ' Text36 reads 80 bytes, and 2374 + 80 = 2454 is the start of Text37.
        Return If(StringCache(36), DecodeString(36, 2374, 80))
    End Function
    Public Shared Function Text37() As String
        ' 2454 + 237 = 2691, the offset of Text38.
        Return If(StringCache(37), DecodeString(37, 2454, 237))
    End Function
    Public Shared Function Text38() As String
        ' Text38 covers 2691 to 2856, and 2691 + 166 = 2857 is Text39's offset.
        Return If(StringCache(38), DecodeString(38, 2691, 166))
    End Function
    Public Shared Function Text39() As String
        Return If(StringCache(39), DecodeString(39, 2857, 41))
    End Function
    Public Shared Function Text40() As String
        Return If(StringCache(40), DecodeString(40, 2898, 110))
    End Function
    Public Shared Function Text41() As String
        Return If(StringCache(41), DecodeString(41, 3008, 105))
    End Function
    Public Shared Function Text42() As String
        Return If(StringCache(42), DecodeString(42, 3113, 23))
    End Function
    Public Shared Function Text43() As String
        Return If(StringCache(43), DecodeString(43, 3136, 60))
    End Function
    Public Shared Function Text44() As String
        ' 3196 + 120 = 3316, which is the offset passed by Text45.
        Return If(StringCache(44), DecodeString(44, 3196, 120))
    End Function
    Public Shared Function Text45() As String
        Return If(StringCache(45), DecodeString(45, 3316, 75))
    End Function
    Public Shared Function Text46() As String
        ' Text46 spans 140 bytes, so 3391 + 140 = 3531, and Text47 then reads 124 bytes from there
        ' up to 3655.
        Return If(StringCache(46), DecodeString(46, 3391, 140))
    End Function
    Public Shared Function Text47() As String
        Return If(StringCache(47), DecodeString(47, 3531, 124))
    End Function
    Public Shared Function Text48() As String
        Return If(StringCache(48), DecodeString(48, 3655, 73))
    End Function
    Public Shared Function Text49() As String
        Return If(StringCache(49), DecodeString(49, 3728, 29))
    End Function
    Public Shared Function Text50() As String
        ' Text50 reads 148 bytes from 3757, and 3757 + 148 = 3905 is Text51's offset.
        Return If(StringCache(50), DecodeString(50, 3757, 148))
    End Function
    Public Shared Function Text51() As String
        Return If(StringCache(51), DecodeString(51, 3905, 91))
    End Function
    Public Shared Function Text52() As String
        Return If(StringCache(52), DecodeString(52, 3996, 24))
    End Function
    Public Shared Function Text53() As String
        ' Text53 is one of the longer entries, 199 bytes from 4020 through 4218, so Text54 begins
        ' at 4219.
        Return If(StringCache(53), DecodeString(53, 4020, 199))
    End Function
    Public Shared Function Text54() As String
        Return If(StringCache(54), DecodeString(54, 4219, 15))
    End Function
    Public Shared Function Text55() As String
        Return If(StringCache(55), DecodeString(55, 4234, 30))
    End Function
    Public Shared Function Text56() As String
        ' Text56 and Text57 are eight bytes each, covering 4264 to 4271 and 4272 to 4279, and
        ' Text58 follows at 4280.
        Return If(StringCache(56), DecodeString(56, 4264, 8))
    End Function
    Public Shared Function Text57() As String
        Return If(StringCache(57), DecodeString(57, 4272, 8))
    End Function
    Public Shared Function Text58() As String
        Return If(StringCache(58), DecodeString(58, 4280, 20))
    End Function
    Public Shared Function Text59() As String
        Return If(StringCache(59), DecodeString(59, 4300, 7))
    End Function
    Public Shared Function Text60() As String
        Return If(StringCache(60), DecodeString(60, 4307, 10))
    End Function
    Public Shared Function Text61() As String
        Return If(StringCache(61), DecodeString(61, 4317, 4))
    End Function
    Public Shared Function Text62() As String
        Return If(StringCache(62), DecodeString(62, 4321, 5))
    End Function
    Public Shared Function Text63() As String
        Return If(StringCache(63), DecodeString(63, 4326, 7))
    End Function
    Public Shared Function Text64() As String
        Return If(StringCache(64), DecodeString(64, 4333, 9))
    End Function
    Public Shared Function Text65() As String
        ' A single byte at 4342, so Text66 begins at 4343.
        Return If(StringCache(65), DecodeString(65, 4342, 1))
    End Function
    Public Shared Function Text66() As String
        Return If(StringCache(66), DecodeString(66, 4343, 12))
    End Function
    Public Shared Function Text67() As String
        Return If(StringCache(67), DecodeString(67, 4355, 4))
    End Function
    Public Shared Function Text68() As String
        Return If(StringCache(68), DecodeString(68, 4359, 17))
    End Function
    Public Shared Function Text69() As String
        Return If(StringCache(69), DecodeString(69, 4376, 10))
    End Function
    Public Shared Function Text70() As String
        Return If(StringCache(70), DecodeString(70, 4386, 7))
    End Function
    Public Shared Function Text71() As String
        Return If(StringCache(71), DecodeString(71, 4393, 3))
    End Function
    Public Shared Function Text72() As String
        ' Text72, Text73 and Text74 read four bytes each, at 4396, 4400 and 4404, so Text75 begins
        ' at 4408 = 4396 + 3 × 4.
        Return If(StringCache(72), DecodeString(72, 4396, 4))
    End Function
    Public Shared Function Text73() As String
        Return If(StringCache(73), DecodeString(73, 4400, 4))
    End Function
    Public Shared Function Text74() As String
        Return If(StringCache(74), DecodeString(74, 4404, 4))
    End Function
    Public Shared Function Text75() As String
        Return If(StringCache(75), DecodeString(75, 4408, 5))
    End Function
    Public Shared Function Text76() As String
        Return If(StringCache(76), DecodeString(76, 4413, 6))
    End Function
    Public Shared Function Text77() As String
        Return If(StringCache(77), DecodeString(77, 4419, 5))
    End Function
    Public Shared Function Text78() As String
        Return If(StringCache(78), DecodeString(78, 4424, 6))
    End Function
    Public Shared Function Text79() As String
        Return If(StringCache(79), DecodeString(79, 4430, 6))
    End Function
    Public Shared Function Text80() As String
        Return If(StringCache(80), DecodeString(80, 4436, 7))
    End Function
    Public Shared Function Text81() As String
        Return If(StringCache(81), DecodeString(81, 4443, 4))
    End Function
    Public Shared Function Text82() As String
        Return If(StringCache(82), DecodeString(82, 4447, 4))
    End Function
    Public Shared Function Text83() As String
        Return If(StringCache(83), DecodeString(83, 4451, 3))
    End Function
    Public Shared Function Text84() As String
        Return If(StringCache(84), DecodeString(84, 4454, 5))
    End Function
    Public Shared Function Text85() As String
        Return If(StringCache(85), DecodeString(85, 4459, 4))
    End Function
    Public Shared Function Text86() As String
        Return If(StringCache(86), DecodeString(86, 4463, 3))
    End Function
    Public Shared Function Text87() As String
        Return If(StringCache(87), DecodeString(87, 4466, 7))
    End Function
    Public Shared Function Text88() As String
        Return If(StringCache(88), DecodeString(88, 4473, 8))
    End Function
    Public Shared Function Text89() As String
        Return If(StringCache(89), DecodeString(89, 4481, 9))
    End Function
    Public Shared Function Text90() As String
        ' Text90 reads 30 bytes, and 4490 + 30 = 4520 is Text91's offset.
        Return If(StringCache(90), DecodeString(90, 4490, 30))
    End Function
    Public Shared Function Text91() As String
        Return If(StringCache(91), DecodeString(91, 4520, 10))
    End Function
    Public Shared Function Text92() As String
        Return If(StringCache(92), DecodeString(92, 4530, 9))
    End Function
    Public Shared Function Text93() As String
        ' Text93 is also 30 bytes, from 4539, so Text94 starts at 4569.
        Return If(StringCache(93), DecodeString(93, 4539, 30))
    End Function
    Public Shared Function Text94() As String
        Return If(StringCache(94), DecodeString(94, 4569, 26))
    End Function
    Public Shared Function Text95() As String
        Return If(StringCache(95), DecodeString(95, 4595, 10))
    End Function
    Public Shared Function Text96() As String
        Return If(StringCache(96), DecodeString(96, 4605, 9))
    End Function
    Public Shared Function Text97() As String
        Return If(StringCache(97), DecodeString(97, 4614, 7))
    End Function
    Public Shared Function Text98() As String
        Return If(StringCache(98), DecodeString(98, 4621, 9))
    End Function
    Public Shared Function Text99() As String
        ' 4630 + 31 = 4661, where Text100 begins.
        Return If(StringCache(99), DecodeString(99, 4630, 31))
    End Function
    Public Shared Function Text100() As String
        Return If(StringCache(100), DecodeString(100, 4661, 30))
    End Function
    Public Shared Function Text101() As String
        Return If(StringCache(101), DecodeString(101, 4691, 15))
    End Function
    Public Shared Function Text102() As String
        Return If(StringCache(102), DecodeString(102, 4706, 13))
    End Function
    Public Shared Function Text103() As String
        Return If(StringCache(103), DecodeString(103, 4719, 31))
    End Function
    Public Shared Function Text104() As String
        Return If(StringCache(104), DecodeString(104, 4750, 9))
    End Function
    Public Shared Function Text105() As String
        Return If(StringCache(105), DecodeString(105, 4759, 7))
    End Function
    Public Shared Function Text106() As String
        Return If(StringCache(106), DecodeString(106, 4766, 19))
    End Function
    Public Shared Function Text107() As String
        Return If(StringCache(107), DecodeString(107, 4785, 8))
    End Function
    Public Shared Function Text108() As String
        Return If(StringCache(108), DecodeString(108, 4793, 23))
    End Function
    Public Shared Function Text109() As String
        Return If(StringCache(109), DecodeString(109, 4816, 18))
    End Function
    Public Shared Function Text110() As String
        Return If(StringCache(110), DecodeString(110, 4834, 22))
    End Function
    Public Shared Function Text111() As String
        Return If(StringCache(111), DecodeString(111, 4856, 12))
    End Function
    Public Shared Function Text112() As String
        ' Text112 reads 95 bytes from 4868 through 4962, and Text113 starts at 4963.
        Return If(StringCache(112), DecodeString(112, 4868, 95))
    End Function
    Public Shared Function Text113() As String
        Return If(StringCache(113), DecodeString(113, 4963, 32))
    End Function
    Public Shared Function Text114() As String
        Return If(StringCache(114), DecodeString(114, 4995, 4))
    End Function
    Public Shared Function Text115() As String
        ' Text115 spans 63 bytes, and 4999 + 63 = 5062 is Text116's offset.
        Return If(StringCache(115), DecodeString(115, 4999, 63))
    End Function
    Public Shared Function Text116() As String
        Return If(StringCache(116), DecodeString(116, 5062, 3))
    End Function
    Public Shared Function Text117() As String
        Return If(StringCache(117), DecodeString(117, 5065, 9))
    End Function
    Public Shared Function Text118() As String
        ' Text117 and Text118 are nine bytes each, at 5065 and 5074, and Text119 follows at 5083.
        Return If(StringCache(118), DecodeString(118, 5074, 9))
    End Function
    Public Shared Function Text119() As String
        Return If(StringCache(119), DecodeString(119, 5083, 6))
    End Function
    Public Shared Function Text120() As String
        Return If(StringCache(120), DecodeString(120, 5089, 23))
    End Function
    Public Shared Function Text121() As String
        Return If(StringCache(121), DecodeString(121, 5112, 20))
    End Function
    Public Shared Function Text122() As String
        Return If(StringCache(122), DecodeString(122, 5132, 20))
    End Function
    Public Shared Function Text123() As String
        Return If(StringCache(123), DecodeString(123, 5152, 5))
    End Function
    Public Shared Function Text124() As String
        Return If(StringCache(124), DecodeString(124, 5157, 10))
    End Function
    Public Shared Function Text125() As String
        Return If(StringCache(125), DecodeString(125, 5167, 12))
    End Function
    Public Shared Function Text126() As String
        ' Text126 and Text127 take ten bytes each, from 5179 and 5189, so Text128 starts at 5199.
        Return If(StringCache(126), DecodeString(126, 5179, 10))
    End Function
    Public Shared Function Text127() As String
        Return If(StringCache(127), DecodeString(127, 5189, 10))
    End Function
    Public Shared Function Text128() As String
        Return If(StringCache(128), DecodeString(128, 5199, 24))
    End Function
    Public Shared Function Text129() As String
        Return If(StringCache(129), DecodeString(129, 5223, 4))
    End Function
    Public Shared Function Text130() As String
        ' Text130 and Text131 are 13 bytes each, at 5227 and 5240, which puts Text132 at 5253.
        Return If(StringCache(130), DecodeString(130, 5227, 13))
    End Function
    Public Shared Function Text131() As String
        Return If(StringCache(131), DecodeString(131, 5240, 13))
    End Function
    Public Shared Function Text132() As String
        ' Text132 and Text133 both read 27 bytes, from 5253 and from 5280, and Text134 starts at
        ' 5307 = 5253 + 2 × 27.
        Return If(StringCache(132), DecodeString(132, 5253, 27))
    End Function
    Public Shared Function Text133() As String
        Return If(StringCache(133), DecodeString(133, 5280, 27))
    End Function
    Public Shared Function Text134() As String
        Return If(StringCache(134), DecodeString(134, 5307, 6))
    End Function
    Public Shared Function Text135() As String
        Return If(StringCache(135), DecodeString(135, 5313, 3))
    End Function
    Public Shared Function Text136() As String
        Return If(StringCache(136), DecodeString(136, 5316, 17))
    End Function
    Public Shared Function Text137() As String
        Return If(StringCache(137), DecodeString(137, 5333, 2))
    End Function
    Public Shared Function Text138() As String
        Return If(StringCache(138), DecodeString(138, 5335, 9))
    End Function
    Public Shared Function Text139() As String
        Return If(StringCache(139), DecodeString(139, 5344, 12))
    End Function
    Public Shared Function Text140() As String
        Return If(StringCache(140), DecodeString(140, 5356, 23))
    End Function
    Public Shared Function Text141() As String
        Return If(StringCache(141), DecodeString(141, 5379, 26))
    End Function
    Public Shared Function Text142() As String
        Return If(StringCache(142), DecodeString(142, 5405, 6))
    End Function
    Public Shared Function Text143() As String
        Return If(StringCache(143), DecodeString(143, 5411, 24))
    End Function
    Public Shared Function Text144() As String
        Return If(StringCache(144), DecodeString(144, 5435, 10))
    End Function
    Public Shared Function Text145() As String
        ' One byte at 5445, so Text146 begins at 5446.
        Return If(StringCache(145), DecodeString(145, 5445, 1))
    End Function
    Public Shared Function Text146() As String
        Return If(StringCache(146), DecodeString(146, 5446, 13))
    End Function
    Public Shared Function Text147() As String
        Return If(StringCache(147), DecodeString(147, 5459, 5))
    End Function
    Public Shared Function Text148() As String
        Return If(StringCache(148), DecodeString(148, 5464, 6))
    End Function
    Public Shared Function Text149() As String
        Return If(StringCache(149), DecodeString(149, 5470, 11))
    End Function
    Public Shared Function Text150() As String
        Return If(StringCache(150), DecodeString(150, 5481, 10))
    End Function
    Public Shared Function Text151() As String
        Return If(StringCache(151), DecodeString(151, 5491, 44))
    End Function
    Public Shared Function Text152() As String
        Return If(StringCache(152), DecodeString(152, 5535, 25))
    End Function
    Public Shared Function Text153() As String
        Return If(StringCache(153), DecodeString(153, 5560, 10))
    End Function
    Public Shared Function Text154() As String
        ' Text154 reads 44 bytes, ending at 5613. Text155 then reads 45 bytes from 5614, ending at
        ' 5658, so Text156 starts at 5659.
        Return If(StringCache(154), DecodeString(154, 5570, 44))
    End Function
    Public Shared Function Text155() As String
        Return If(StringCache(155), DecodeString(155, 5614, 45))
    End Function
    Public Shared Function Text156() As String
        Return If(StringCache(156), DecodeString(156, 5659, 26))
    End Function
    Public Shared Function Text157() As String
        Return If(StringCache(157), DecodeString(157, 5685, 30))
    End Function
    Public Shared Function Text158() As String
        Return If(StringCache(158), DecodeString(158, 5715, 19))
    End Function
    Public Shared Function Text159() As String
        ' 5734 + 66 = 5800, the offset of Text160.
        Return If(StringCache(159), DecodeString(159, 5734, 66))
    End Function
    Public Shared Function Text160() As String
        Return If(StringCache(160), DecodeString(160, 5800, 13))
    End Function
    Public Shared Function Text161() As String
        Return If(StringCache(161), DecodeString(161, 5813, 31))
    End Function
    Public Shared Function Text162() As String
        Return If(StringCache(162), DecodeString(162, 5844, 29))
    End Function
    Public Shared Function Text163() As String
        Return If(StringCache(163), DecodeString(163, 5873, 10))
    End Function
    Public Shared Function Text164() As String
        ' Text164 reads 108 bytes from 5883, and 5883 + 108 = 5991 is Text165's offset.
        Return If(StringCache(164), DecodeString(164, 5883, 108))
    End Function
    Public Shared Function Text165() As String
        Return If(StringCache(165), DecodeString(165, 5991, 29))
    End Function
    Public Shared Function Text166() As String
        Return If(StringCache(166), DecodeString(166, 6020, 65))
    End Function
    Public Shared Function Text167() As String
        ' Text167 covers 6085 to 6180, so Text168 starts at 6181.
        Return If(StringCache(167), DecodeString(167, 6085, 96))
    End Function
    Public Shared Function Text168() As String
        Return If(StringCache(168), DecodeString(168, 6181, 63))
    End Function
    Public Shared Function Text169() As String
        Return If(StringCache(169), DecodeString(169, 6244, 70))
    End Function
    Public Shared Function Text170() As String
        ' Text170 and Text171 are 46 bytes each, at 6314 and 6360, and Text172 follows at 6406.
        Return If(StringCache(170), DecodeString(170, 6314, 46))
    End Function
    Public Shared Function Text171() As String
        Return If(StringCache(171), DecodeString(171, 6360, 46))
    End Function
    Public Shared Function Text172() As String
        Return If(StringCache(172), DecodeString(172, 6406, 47))
    End Function
    Public Shared Function Text173() As String
        Return If(StringCache(173), DecodeString(173, 6453, 78))
    End Function
    Public Shared Function Text174() As String
        Return If(StringCache(174), DecodeString(174, 6531, 11))
    End Function
    Public Shared Function Text175() As String
        Return If(StringCache(175), DecodeString(175, 6542, 30))
    End Function
    Public Shared Function Text176() As String
        Return If(StringCache(176), DecodeString(176, 6572, 11))
    End Function
    Public Shared Function Text177() As String
        Return If(StringCache(177), DecodeString(177, 6583, 15))
    End Function
    Public Shared Function Text178() As String
        ' Text178 reads 76 bytes, and 6598 + 76 = 6674 is where Text179 begins.
        Return If(StringCache(178), DecodeString(178, 6598, 76))
    End Function
    Public Shared Function Text179() As String
        Return If(StringCache(179), DecodeString(179, 6674, 65))
    End Function
    Public Shared Function Text180() As String
        Return If(StringCache(180), DecodeString(180, 6739, 4))
    End Function
    Public Shared Function Text181() As String
        Return If(StringCache(181), DecodeString(181, 6743, 6))
    End Function
    ''' <summary>
    ''' From Text182 through Text219 each entry is between 1 and 11 bytes, and together they fill
    ''' bytes 6749 to 6890. Text219 starts at 6886, reads five bytes and ends at 6890, so Text220
    ''' begins at 6891.
    ''' </summary>
    Public Shared Function Text182() As String
        Return If(StringCache(182), DecodeString(182, 6749, 1))
    End Function
    Public Shared Function Text183() As String
        Return If(StringCache(183), DecodeString(183, 6750, 11))
    End Function
    Public Shared Function Text184() As String
        ' Text183 reads 11 bytes from 6750, so this entry starts at 6761 and Text185 at 6763.
        Return If(StringCache(184), DecodeString(184, 6761, 2))
    End Function
    Public Shared Function Text185() As String
        Return If(StringCache(185), DecodeString(185, 6763, 4))
    End Function
    Public Shared Function Text186() As String
        Return If(StringCache(186), DecodeString(186, 6767, 1))
    End Function
    Public Shared Function Text187() As String
        Return If(StringCache(187), DecodeString(187, 6768, 8))
    End Function
    Public Shared Function Text188() As String
        ' One-byte entries sit between eight-byte ones here: Text187 covers 6768 to 6775, this
        ' entry takes 6776, and Text189 covers 6777 to 6784.
        Return If(StringCache(188), DecodeString(188, 6776, 1))
    End Function
    Public Shared Function Text189() As String
        Return If(StringCache(189), DecodeString(189, 6777, 8))
    End Function
    Public Shared Function Text190() As String
        Return If(StringCache(190), DecodeString(190, 6785, 1))
    End Function
    Public Shared Function Text191() As String
        Return If(StringCache(191), DecodeString(191, 6786, 10))
    End Function
    Public Shared Function Text192() As String
        Return If(StringCache(192), DecodeString(192, 6796, 2))
    End Function
    Public Shared Function Text193() As String
        Return If(StringCache(193), DecodeString(193, 6798, 4))
    End Function
    Public Shared Function Text194() As String
        Return If(StringCache(194), DecodeString(194, 6802, 2))
    End Function
    Public Shared Function Text195() As String
        Return If(StringCache(195), DecodeString(195, 6804, 6))
    End Function
    Public Shared Function Text196() As String
        Return If(StringCache(196), DecodeString(196, 6810, 1))
    End Function
    Public Shared Function Text197() As String
        Return If(StringCache(197), DecodeString(197, 6811, 5))
    End Function
    Public Shared Function Text198() As String
        Return If(StringCache(198), DecodeString(198, 6816, 1))
    End Function
    Public Shared Function Text199() As String
        Return If(StringCache(199), DecodeString(199, 6817, 10))
    End Function
    Public Shared Function Text200() As String
        ' Text200 and Text201 take two bytes and one byte, at 6827 and 6829, and Text202 follows
        ' at 6830.
        Return If(StringCache(200), DecodeString(200, 6827, 2))
    End Function
    Public Shared Function Text201() As String
        Return If(StringCache(201), DecodeString(201, 6829, 1))
    End Function
    Public Shared Function Text202() As String
        Return If(StringCache(202), DecodeString(202, 6830, 2))
    End Function
    Public Shared Function Text203() As String
        Return If(StringCache(203), DecodeString(203, 6832, 2))
    End Function
    Public Shared Function Text204() As String
        Return If(StringCache(204), DecodeString(204, 6834, 2))
    End Function
    Public Shared Function Text205() As String
        Return If(StringCache(205), DecodeString(205, 6836, 4))
    End Function
    Public Shared Function Text206() As String
        Return If(StringCache(206), DecodeString(206, 6840, 5))
    End Function
    Public Shared Function Text207() As String
        Return If(StringCache(207), DecodeString(207, 6845, 3))
    End Function
    Public Shared Function Text208() As String
        Return If(StringCache(208), DecodeString(208, 6848, 4))
    End Function
    Public Shared Function Text209() As String
        Return If(StringCache(209), DecodeString(209, 6852, 7))
    End Function
    Public Shared Function Text210() As String
        Return If(StringCache(210), DecodeString(210, 6859, 3))
    End Function
    Public Shared Function Text211() As String
        Return If(StringCache(211), DecodeString(211, 6862, 3))
    End Function
    Public Shared Function Text212() As String
        ' Text210, Text211 and Text212 read three bytes each, from 6859, 6862 and 6865, so Text213
        ' begins at 6868.
        Return If(StringCache(212), DecodeString(212, 6865, 3))
    End Function
    Public Shared Function Text213() As String
        Return If(StringCache(213), DecodeString(213, 6868, 6))
    End Function
    Public Shared Function Text214() As String
        Return If(StringCache(214), DecodeString(214, 6874, 2))
    End Function
    Public Shared Function Text215() As String
        Return If(StringCache(215), DecodeString(215, 6876, 3))
    End Function
    Public Shared Function Text216() As String
        Return If(StringCache(216), DecodeString(216, 6879, 1))
    End Function
    Public Shared Function Text217() As String
        Return If(StringCache(217), DecodeString(217, 6880, 2))
    End Function
    Public Shared Function Text218() As String
        Return If(StringCache(218), DecodeString(218, 6882, 4))
    End Function
    Public Shared Function Text219() As String
        Return If(StringCache(219), DecodeString(219, 6886, 5))
    End Function
    Public Shared Function Text220() As String
        ' This is the first long entry after the short run. It reads 73 bytes from 6891, so
        ' Text221 starts at 6964.
        Return If(StringCache(220), DecodeString(220, 6891, 73))
    End Function
    Public Shared Function Text221() As String
        Return If(StringCache(221), DecodeString(221, 6964, 46))
    End Function
    Public Shared Function Text222() As String
        Return If(StringCache(222), DecodeString(222, 7010, 70))
    End Function
    Public Shared Function Text223() As String
        ' Text223 reads 85 bytes and Text224 reads 83, so 7080 + 85 = 7165 and 7165 + 83 = 7248,
        ' where Text225 begins.
        Return If(StringCache(223), DecodeString(223, 7080, 85))
    End Function
    Public Shared Function Text224() As String
        Return If(StringCache(224), DecodeString(224, 7165, 83))
    End Function
    Public Shared Function Text225() As String
        Return If(StringCache(225), DecodeString(225, 7248, 40))
    End Function
    Public Shared Function Text226() As String
        Return If(StringCache(226), DecodeString(226, 7288, 53))
    End Function
    Public Shared Function Text227() As String
        Return If(StringCache(227), DecodeString(227, 7341, 48))
    End Function
    Public Shared Function Text228() As String
        Return If(StringCache(228), DecodeString(228, 7389, 6))
    End Function
    Public Shared Function Text229() As String
        Return If(StringCache(229), DecodeString(229, 7395, 6))
    End Function
    Public Shared Function Text230() As String
        Return If(StringCache(230), DecodeString(230, 7401, 45))
    End Function
    Public Shared Function Text231() As String
        Return If(StringCache(231), DecodeString(231, 7446, 62))
    End Function
    Public Shared Function Text232() As String
        Return If(StringCache(232), DecodeString(232, 7508, 43))
    End Function
    Public Shared Function Text233() As String
        Return If(StringCache(233), DecodeString(233, 7551, 58))
    End Function
    Public Shared Function Text234() As String
        Return If(StringCache(234), DecodeString(234, 7609, 52))
    End Function
    Public Shared Function Text235() As String
        Return If(StringCache(235), DecodeString(235, 7661, 68))
    End Function
    Public Shared Function Text236() As String
        Return If(StringCache(236), DecodeString(236, 7729, 62))
    End Function
    Public Shared Function Text237() As String
        Return If(StringCache(237), DecodeString(237, 7791, 68))
    End Function
    Public Shared Function Text238() As String
        ' Text238 spans 98 bytes, from 7859 through 7956, and Text239 starts at 7957.
        Return If(StringCache(238), DecodeString(238, 7859, 98))
    End Function
    Public Shared Function Text239() As String
        Return If(StringCache(239), DecodeString(239, 7957, 68))
    End Function
    Public Shared Function Text240() As String
        Return If(StringCache(240), DecodeString(240, 8025, 65))
    End Function
    Public Shared Function Text241() As String
        ' 8090 + 76 = 8166, the offset of the first of the two one-byte entries that follow.
        Return If(StringCache(241), DecodeString(241, 8090, 76))
    End Function
    Public Shared Function Text242() As String
        ' Text242 and Text243 are one byte each, at 8166 and 8167, and Text244 follows at 8168.
        Return If(StringCache(242), DecodeString(242, 8166, 1))
    End Function
    Public Shared Function Text243() As String
        Return If(StringCache(243), DecodeString(243, 8167, 1))
    End Function
    Public Shared Function Text244() As String
        ' Text244 reads 70 bytes from 8168, so Text245 starts at 8238.
        Return If(StringCache(244), DecodeString(244, 8168, 70))
    End Function
    Public Shared Function Text245() As String
        Return If(StringCache(245), DecodeString(245, 8238, 93))
    End Function
    Public Shared Function Text246() As String
        ' Text246 covers 8331 to 8429, and 8331 + 99 = 8430 is Text247's offset.
        Return If(StringCache(246), DecodeString(246, 8331, 99))
    End Function
    Public Shared Function Text247() As String
        Return If(StringCache(247), DecodeString(247, 8430, 36))
    End Function
    Public Shared Function Text248() As String
        Return If(StringCache(248), DecodeString(248, 8466, 45))
    End Function
    Public Shared Function Text249() As String
        Return If(StringCache(249), DecodeString(249, 8511, 48))
    End Function
    Public Shared Function Text250() As String
        Return If(StringCache(250), DecodeString(250, 8559, 50))
    End Function
    Public Shared Function Text251() As String
        ' Text251 and Text252 are 48 bytes each, at 8609 and 8657, which places Text253 at 8705.
        Return If(StringCache(251), DecodeString(251, 8609, 48))
    End Function
    Public Shared Function Text252() As String
        Return If(StringCache(252), DecodeString(252, 8657, 48))
    End Function
    Public Shared Function Text253() As String
        Return If(StringCache(253), DecodeString(253, 8705, 50))
    End Function
    Public Shared Function Text254() As String
        Return If(StringCache(254), DecodeString(254, 8755, 52))
    End Function
    Public Shared Function Text255() As String
        Return If(StringCache(255), DecodeString(255, 8807, 46))
    End Function
    Public Shared Function Text256() As String
        Return If(StringCache(256), DecodeString(256, 8853, 19))
    End Function
    Public Shared Function Text257() As String
        Return If(StringCache(257), DecodeString(257, 8872, 31))
    End Function
    Public Shared Function Text258() As String
        Return If(StringCache(258), DecodeString(258, 8903, 39))
    End Function
    Public Shared Function Text259() As String
        Return If(StringCache(259), DecodeString(259, 8942, 32))
    End Function
    Public Shared Function Text260() As String
        Return If(StringCache(260), DecodeString(260, 8974, 35))
    End Function
    Public Shared Function Text261() As String
        Return If(StringCache(261), DecodeString(261, 9009, 42))
    End Function
    Public Shared Function Text262() As String
        Return If(StringCache(262), DecodeString(262, 9051, 45))
    End Function
    Public Shared Function Text263() As String
        Return If(StringCache(263), DecodeString(263, 9096, 50))
    End Function
    Public Shared Function Text264() As String
        Return If(StringCache(264), DecodeString(264, 9146, 39))
    End Function
    Public Shared Function Text265() As String
        Return If(StringCache(265), DecodeString(265, 9185, 47))
    End Function
    Public Shared Function Text266() As String
        Return If(StringCache(266), DecodeString(266, 9232, 39))
    End Function
    Public Shared Function Text267() As String
        Return If(StringCache(267), DecodeString(267, 9271, 53))
    End Function
    Public Shared Function Text268() As String
        Return If(StringCache(268), DecodeString(268, 9324, 45))
    End Function
    Public Shared Function Text269() As String
        Return If(StringCache(269), DecodeString(269, 9369, 40))
    End Function
    Public Shared Function Text270() As String
        Return If(StringCache(270), DecodeString(270, 9409, 37))
    End Function
    Public Shared Function Text271() As String
        Return If(StringCache(271), DecodeString(271, 9446, 44))
    End Function
    Public Shared Function Text272() As String
        Return If(StringCache(272), DecodeString(272, 9490, 36))
    End Function
    Public Shared Function Text273() As String
        Return If(StringCache(273), DecodeString(273, 9526, 45))
    End Function
    Public Shared Function Text274() As String
        Return If(StringCache(274), DecodeString(274, 9571, 38))
    End Function
    Public Shared Function Text275() As String
        Return If(StringCache(275), DecodeString(275, 9609, 47))
    End Function
    Public Shared Function Text276() As String
        Return If(StringCache(276), DecodeString(276, 9656, 34))
    End Function
    Public Shared Function Text277() As String
        Return If(StringCache(277), DecodeString(277, 9690, 29))
    End Function
    Public Shared Function Text278() As String
        Return If(StringCache(278), DecodeString(278, 9719, 60))
    End Function
    Public Shared Function Text279() As String
        Return If(StringCache(279), DecodeString(279, 9779, 42))
    End Function
    Public Shared Function Text280() As String
        Return If(StringCache(280), DecodeString(280, 9821, 50))
    End Function
    Public Shared Function Text281() As String
        Return If(StringCache(281), DecodeString(281, 9871, 43))
    End Function
    Public Shared Function Text282() As String
        ' Text282 reads 63 bytes, and 9914 + 63 = 9977 is the offset Text283 uses.
        Return If(StringCache(282), DecodeString(282, 9914, 63))
    End Function
    Public Shared Function Text283() As String
        Return If(StringCache(283), DecodeString(283, 9977, 55))
    End Function
    Public Shared Function Text284() As String
        ' Text283 starts at 9977 and reads 55 bytes, and 9977 + 55 = 10032, so this entry picks up
        ' exactly where that one ends.
        Return If(StringCache(284), DecodeString(284, 10032, 7))
    End Function
    Public Shared Function Text285() As String
        Return If(StringCache(285), DecodeString(285, 10039, 6))
    End Function
    Public Shared Function Text286() As String
        Return If(StringCache(286), DecodeString(286, 10045, 6))
    End Function
    Public Shared Function Text287() As String
        Return If(StringCache(287), DecodeString(287, 10051, 4))
    End Function
    Public Shared Function Text288() As String
        Return If(StringCache(288), DecodeString(288, 10055, 12))
    End Function
    Public Shared Function Text289() As String
        Return If(StringCache(289), DecodeString(289, 10067, 9))
    End Function
    Public Shared Function Text290() As String
        Return If(StringCache(290), DecodeString(290, 10076, 4))
    End Function
    Public Shared Function Text291() As String
        Return If(StringCache(291), DecodeString(291, 10080, 5))
    End Function
    Public Shared Function Text292() As String
        Return If(StringCache(292), DecodeString(292, 10085, 16))
    End Function
    Public Shared Function Text293() As String
        ' One byte at 10101, and Text294 picks up at 10102.
        Return If(StringCache(293), DecodeString(293, 10101, 1))
    End Function
    Public Shared Function Text294() As String
        Return If(StringCache(294), DecodeString(294, 10102, 24))
    End Function
    Public Shared Function Text295() As String
        Return If(StringCache(295), DecodeString(295, 10126, 26))
    End Function
    Public Shared Function Text296() As String
        Return If(StringCache(296), DecodeString(296, 10152, 28))
    End Function
    Public Shared Function Text297() As String
        ' Text297 and Text298 are 27 bytes each, from 10180 and 10207, so Text299 begins at 10234.
        Return If(StringCache(297), DecodeString(297, 10180, 27))
    End Function
    Public Shared Function Text298() As String
        Return If(StringCache(298), DecodeString(298, 10207, 27))
    End Function
    Public Shared Function Text299() As String
        Return If(StringCache(299), DecodeString(299, 10234, 21))
    End Function
    Public Shared Function Text300() As String
        ' Text299 and this entry read 21 bytes each, at 10234 and 10255, and Text301 follows at
        ' 10276.
        Return If(StringCache(300), DecodeString(300, 10255, 21))
    End Function
    Public Shared Function Text301() As String
        Return If(StringCache(301), DecodeString(301, 10276, 30))
    End Function
    Public Shared Function Text302() As String
        Return If(StringCache(302), DecodeString(302, 10306, 24))
    End Function
    Public Shared Function Text303() As String
        Return If(StringCache(303), DecodeString(303, 10330, 21))
    End Function
    Public Shared Function Text304() As String
        ' Text304 takes two bytes at 10351, then Text305 and Text306 take one byte each at 10353
        ' and 10354. That puts Text307 at 10355.
        Return If(StringCache(304), DecodeString(304, 10351, 2))
    End Function
    Public Shared Function Text305() As String
        Return If(StringCache(305), DecodeString(305, 10353, 1))
    End Function
    Public Shared Function Text306() As String
        Return If(StringCache(306), DecodeString(306, 10354, 1))
    End Function
    Public Shared Function Text307() As String
        ' This starts a run of six 4-byte entries covering bytes 10355 to 10378. Each offset is
        ' the previous one plus 4, for example 10355 + 4 = 10359, and Text313 then starts at
        ' 10379.
        Return If(StringCache(307), DecodeString(307, 10355, 4))
    End Function
    Public Shared Function Text308() As String
        Return If(StringCache(308), DecodeString(308, 10359, 4))
    End Function
    Public Shared Function Text309() As String
        Return If(StringCache(309), DecodeString(309, 10363, 4))
    End Function
    Public Shared Function Text310() As String
        Return If(StringCache(310), DecodeString(310, 10367, 4))
    End Function
    Public Shared Function Text311() As String
        Return If(StringCache(311), DecodeString(311, 10371, 4))
    End Function
    Public Shared Function Text312() As String
        Return If(StringCache(312), DecodeString(312, 10375, 4))
    End Function
    Public Shared Function Text313() As String
        ' Text313 begins just after the 4-byte run, and 10379 + 9 = 10388 is Text314's offset.
        Return If(StringCache(313), DecodeString(313, 10379, 9))
    End Function
    Public Shared Function Text314() As String
        Return If(StringCache(314), DecodeString(314, 10388, 14))
    End Function
    Public Shared Function Text315() As String
        Return If(StringCache(315), DecodeString(315, 10402, 3))
    End Function
    Public Shared Function Text316() As String
        Return If(StringCache(316), DecodeString(316, 10405, 3))
    End Function
    Public Shared Function Text317() As String
        Return If(StringCache(317), DecodeString(317, 10408, 4))
    End Function
    Public Shared Function Text318() As String
        Return If(StringCache(318), DecodeString(318, 10412, 3))
    End Function
    Public Shared Function Text319() As String
        ' Text319 through Text323 read nine bytes each, starting at 10415, 10424, 10433, 10442 and
        ' 10451, so Text324 starts at 10415 + 5 × 9 = 10460.
        Return If(StringCache(319), DecodeString(319, 10415, 9))
    End Function
    Public Shared Function Text320() As String
        Return If(StringCache(320), DecodeString(320, 10424, 9))
    End Function
    Public Shared Function Text321() As String
        Return If(StringCache(321), DecodeString(321, 10433, 9))
    End Function
    Public Shared Function Text322() As String
        Return If(StringCache(322), DecodeString(322, 10442, 9))
    End Function
    Public Shared Function Text323() As String
        Return If(StringCache(323), DecodeString(323, 10451, 9))
    End Function
    Public Shared Function Text324() As String
        Return If(StringCache(324), DecodeString(324, 10460, 7))
    End Function
    Public Shared Function Text325() As String
        Return If(StringCache(325), DecodeString(325, 10467, 14))
    End Function
    Public Shared Function Text326() As String
        ' Text326 reads 42 bytes, and 10481 + 42 = 10523 is where Text327 begins.
        Return If(StringCache(326), DecodeString(326, 10481, 42))
    End Function
    Public Shared Function Text327() As String
        Return If(StringCache(327), DecodeString(327, 10523, 50))
    End Function
    Public Shared Function Text328() As String
        Return If(StringCache(328), DecodeString(328, 10573, 6))
    End Function
    Public Shared Function Text329() As String
        Return If(StringCache(329), DecodeString(329, 10579, 51))
    End Function
    Public Shared Function Text330() As String
        Return If(StringCache(330), DecodeString(330, 10630, 47))
    End Function
    Public Shared Function Text331() As String
        Return If(StringCache(331), DecodeString(331, 10677, 6))
    End Function
    Public Shared Function Text332() As String
        Return If(StringCache(332), DecodeString(332, 10683, 51))
    End Function
    Public Shared Function Text333() As String
        Return If(StringCache(333), DecodeString(333, 10734, 4))
    End Function
    Public Shared Function Text334() As String
        Return If(StringCache(334), DecodeString(334, 10738, 47))
    End Function
    Public Shared Function Text335() As String
        Return If(StringCache(335), DecodeString(335, 10785, 42))
    End Function
    Public Shared Function Text336() As String
        Return If(StringCache(336), DecodeString(336, 10827, 43))
    End Function
    Public Shared Function Text337() As String
        Return If(StringCache(337), DecodeString(337, 10870, 5))
    End Function
    Public Shared Function Text338() As String
        Return If(StringCache(338), DecodeString(338, 10875, 3))
    End Function
    Public Shared Function Text339() As String
        Return If(StringCache(339), DecodeString(339, 10878, 50))
    End Function
    Public Shared Function Text340() As String
        Return If(StringCache(340), DecodeString(340, 10928, 51))
    End Function
    Public Shared Function Text341() As String
        ' Text341 reads 56 bytes from 10979, ending at 11034, so Text342 opens the next 4-byte run
        ' at 11035.
        Return If(StringCache(341), DecodeString(341, 10979, 56))
    End Function
    Public Shared Function Text342() As String
        Return If(StringCache(342), DecodeString(342, 11035, 4))
    End Function
    Public Shared Function Text343() As String
        Return If(StringCache(343), DecodeString(343, 11039, 4))
    End Function
    Public Shared Function Text344() As String
        ' This is the third of six 4-byte entries running from 11035 to 11058. Text348 follows at
        ' 11059.
        Return If(StringCache(344), DecodeString(344, 11043, 4))
    End Function
    Public Shared Function Text345() As String
        Return If(StringCache(345), DecodeString(345, 11047, 4))
    End Function
    Public Shared Function Text346() As String
        Return If(StringCache(346), DecodeString(346, 11051, 4))
    End Function
    Public Shared Function Text347() As String
        Return If(StringCache(347), DecodeString(347, 11055, 4))
    End Function
    Public Shared Function Text348() As String
        ' Text348 reads 11 bytes right after that run, and 11059 + 11 = 11070 is Text349's offset.
        Return If(StringCache(348), DecodeString(348, 11059, 11))
    End Function
    Public Shared Function Text349() As String
        Return If(StringCache(349), DecodeString(349, 11070, 31))
    End Function
    Public Shared Function Text350() As String
        Return If(StringCache(350), DecodeString(350, 11101, 45))
    End Function
    Public Shared Function Text351() As String
        Return If(StringCache(351), DecodeString(351, 11146, 53))
    End Function
    Public Shared Function Text352() As String
        Return If(StringCache(352), DecodeString(352, 11199, 54))
    End Function
    Public Shared Function Text353() As String
        Return If(StringCache(353), DecodeString(353, 11253, 50))
    End Function
    Public Shared Function Text354() As String
        Return If(StringCache(354), DecodeString(354, 11303, 54))
    End Function
    Public Shared Function Text355() As String
        Return If(StringCache(355), DecodeString(355, 11357, 50))
    End Function
    Public Shared Function Text356() As String
        Return If(StringCache(356), DecodeString(356, 11407, 45))
    End Function
    Public Shared Function Text357() As String
        Return If(StringCache(357), DecodeString(357, 11452, 46))
    End Function
    Public Shared Function Text358() As String
        Return If(StringCache(358), DecodeString(358, 11498, 53))
    End Function
    Public Shared Function Text359() As String
        Return If(StringCache(359), DecodeString(359, 11551, 54))
    End Function
    Public Shared Function Text360() As String
        ' 11605 + 59 = 11664, where Text361 begins.
        Return If(StringCache(360), DecodeString(360, 11605, 59))
    End Function
    Public Shared Function Text361() As String
        ' Text361 and Text362 are three bytes each, at 11664 and 11667, so Text363 starts at
        ' 11670.
        Return If(StringCache(361), DecodeString(361, 11664, 3))
    End Function
    Public Shared Function Text362() As String
        Return If(StringCache(362), DecodeString(362, 11667, 3))
    End Function
    Public Shared Function Text363() As String
        Return If(StringCache(363), DecodeString(363, 11670, 5))
    End Function
    Public Shared Function Text364() As String
        Return If(StringCache(364), DecodeString(364, 11675, 9))
    End Function
    Public Shared Function Text365() As String
        Return If(StringCache(365), DecodeString(365, 11684, 9))
    End Function
    Public Shared Function Text366() As String
        Return If(StringCache(366), DecodeString(366, 11693, 12))
    End Function
    Public Shared Function Text367() As String
        ' One byte at 11705, directly before the 164-byte Text368.
        Return If(StringCache(367), DecodeString(367, 11705, 1))
    End Function
    Public Shared Function Text368() As String
        ' Reads 164 bytes from 11706, ending at byte 11869, so Text369 begins at 11870.
        Return If(StringCache(368), DecodeString(368, 11706, 164))
    End Function
    Public Shared Function Text369() As String
        ' Text369, Text370 and Text371 are five bytes each, from 11870, 11875 and 11880, which
        ' puts Text372 at 11885.
        Return If(StringCache(369), DecodeString(369, 11870, 5))
    End Function
    Public Shared Function Text370() As String
        Return If(StringCache(370), DecodeString(370, 11875, 5))
    End Function
    Public Shared Function Text371() As String
        Return If(StringCache(371), DecodeString(371, 11880, 5))
    End Function
    Public Shared Function Text372() As String
        ' One byte at 11885, and Text373 takes the next byte at 11886.
        Return If(StringCache(372), DecodeString(372, 11885, 1))
    End Function
    ''' <summary>
    ''' This is the last entry, and 11886 + 1 = 11887 bytes in all. A new entry goes after it, with
    ''' index 374 and offset 11887, and StringCache then needs at least 375 slots. Inserting an
    ''' entry in the middle would mean changing the index and offset of every later accessor,
    ''' because both are written out by hand in each call.
    ''' </summary>
    Public Shared Function Text373() As String
        ' With a StringBytes of exactly 11887 bytes, this call reads its final byte, at index
        ' 11886. With 11886 bytes, GetString throws here and slot 373 stays Nothing.
        Return If(StringCache(373), DecodeString(373, 11886, 1))
    End Function
End Class
End Namespace
