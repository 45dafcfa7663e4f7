' Builds and checks the connection anchors that tie two panel members to a set of wire-check
' members, and rewrites anchor references when members are mapped to output members.
' RecordConnectionPoint collects contacts as ConnectionPair entries. ValidateAttachment then
' clears old cross-references, places each contact on one of the first two panel members, and
' creates a matching anchor on each side whose references point at each other. It also joins the
' two panel members with end anchors at a shared point. Stations come from ProjectOntoPath, which
' projects a point onto a member's ordered path polyline, and TryGetStation adds a closeness limit
' on top of it. The helpers edit the members' IFCConnectionAnchors lists in place, so anchors
' created earlier in a pass are found and reused by later lookups.
Imports System.Globalization
Imports AlreTor
Imports BelneRex

Namespace MemberTopology
Partial Friend NotInheritable Class ConnectionBuilder

    ''' <summary>
    ''' Returns an empty string when each non-null reference on the wire-check members' anchors,
    ''' other than references back to wire-check members, matches exactly one member of Panel.
    ''' Otherwise it returns a formatted message for the first reference that fails, so later
    ''' references are not examined.
    ''' </summary>
    Private Shared Function ValidateConnections(wireCheckMembers As IReadOnlyList(Of Pat_IFC_Member), Panel As IReadOnlyList(Of Pat_IFC_Member)) As String

        ' Validate that all of the IFC anchors found on the Wire Check members have a matching member
        ' on the opposite end of the Panel.
        For Each panelMem As Pat_IFC_Member In wireCheckMembers
            ' Flattens the anchor list into its references, dropping null anchors and null
            ' references before any matching is done.
            For Each connRef As IFCMemberConnectionReference In (From ca In GetMemberIFCConnectionAnchorList(panelMem)
                                                                 Where ca IsNot Nothing
                                                                 From c As IFCMemberConnectionReference In ca.Connections
                                                                 Where c IsNot Nothing
                                                                 Select c)
                ' Skip connections between the wire-check members themselves
                If wireCheckMembers.Any(Function(m As Pat_IFC_Member) connRef.PanelID = m.PanelID AndAlso connRef.MemberNum = m.MemberNum) Then
                    Continue For
                End If

                ' See if there is a member in the other panel connecting back.
                Dim countReverseMems As Integer = Panel.Where(Function(m As Pat_IFC_Member) m IsNot Nothing AndAlso connRef.PanelID = m.PanelID AndAlso connRef.MemberNum = m.MemberNum).Count
                ' A member matches on both PanelID and MemberNum, so two entries in Panel with the
                ' same pair count twice. Zero matches and two or more matches produce different
                ' messages, and exactly one match falls through to the next reference.
                Select Case countReverseMems
                    Case 0
                        ' A missing PanelID or MemberNum is shown in the message as ILang.X rather
                        ' than left blank.
                        Return String.Format(ILang.LANGSTR10529.ToString, If(connRef.PanelID, ILang.X), If(connRef.MemberNum, ILang.X))
                    Case Is <> 1
                        Return String.Format(ILang.LANGSTR10530.ToString, If(connRef.PanelID, ILang.X), If(connRef.MemberNum, ILang.X))
                End Select
            Next
        Next

        Return String.Empty
    End Function

    ''' <summary>
    ''' Picks where an anchor on Player should sit for a connection, trying in turn: the anchor
    ''' named by ref.TargetAnchorID, the anchor already linked to Opposite that lies nearest
    ''' contactPoint, the closest point on Player's path, and finally contactPoint itself.
    ''' </summary>
    Private Shared Function ResolveAnchorPoint(Player As Pat_IFC_Member,
                                     Opposite As Pat_IFC_Member,
                                     ref As IFCMemberConnectionReference,
                                     contactPoint As Point3) As Point3

        ' Only anchors that have a Point can be returned, so anchors without one are dropped
        ' before any lookup.
        Dim candidateAnchors As List(Of IFCMemberConnectionAnchor) =
            (From a In GetMemberIFCConnectionAnchorList(Player)
             Where a IsNot Nothing AndAlso a.Point IsNot Nothing).ToList

        ' Is there an anchor already defined for the target anchor id?
        If Not String.IsNullOrWhiteSpace(ref?.TargetAnchorID) Then
            ' Anchor ids are compared ignoring case, and the first match wins if several anchors
            ' share an id.
            Dim existingMember As IFCMemberConnectionAnchor =
                candidateAnchors.FirstOrDefault(Function(a As IFCMemberConnectionAnchor) String.Equals(a.AnchorID, ref.TargetAnchorID, StringComparison.OrdinalIgnoreCase))

            If Not existingMember Is Nothing Then
                Return New Point3(existingMember.Point)
            End If
        End If

        ' Try finding an existing anchor connected to the opposite member, closest to the contact point
        Dim anchorsToOpposite As List(Of IFCMemberConnectionAnchor) =
            candidateAnchors.Where(Function(a As IFCMemberConnectionAnchor) a.Connections IsNot Nothing AndAlso
                                       a.Connections.Any(Function(c As IFCMemberConnectionReference) c IsNot Nothing AndAlso
                                                             c.PanelID = Opposite.PanelID AndAlso
                                                             c.MemberNum = Opposite.MemberNum)).ToList
        ' Anchors are ranked by squared distance, which orders them the same way as true distance:
        ' anchors 3 and 4 away give 9 and 16, so the one 3 away is returned. Opposite is read
        ' here, so it must be non-null whenever the id lookup did not return.
        If anchorsToOpposite.Any Then
            Return New Point3(anchorsToOpposite.OrderBy(Function(a As IFCMemberConnectionAnchor) a.Point.DistanceSquared(contactPoint)).First.Point)
        End If

        ' Find the closest point on the path.
        Dim station As Decimal = 0D
        Dim stationPoint As Point3 = Nothing
        Dim stationDistance As Decimal = Decimal.MaxValue
        ' Unlike TryGetStation, no distance limit applies here, so a point far off the path still
        ' snaps to its nearest path point. This fails only when Player has fewer than two path
        ' points or no segment of non-zero length.
        If ProjectOntoPath(Player, contactPoint, station, stationPoint, stationDistance) Then
            Return stationPoint
        End If

        ' Fallback to the default contact point itself.
        Return New Point3(contactPoint)
    End Function

    ''' <summary>
    ''' Builds the list of connection points between Wire-Check and Panel members.
    ''' </summary>
    ''' <param name="contactPoints">The list to contain the connections between the Wire-Check and Panel members.</param>
    ''' <param name="opposite">The wire-check member.</param>
    ''' <param name="participantPoint">The contact point on the panel member.</param>
    ''' <param name="externalPoint">The contact point on the wire-check member.</param>
    ''' <param name="isPlayer">True to update the panel side of an existing contact, otherwise the wire-check side.</param>
    Private Shared Sub RecordConnectionPoint(contactPoints As List(Of ConnectionPair),
                                     opposite As Pat_IFC_Member,
                                     participantPoint As Point3,
                                     externalPoint As Point3,
                                     isPlayer As Boolean)

        ' Adds a contact between a panel member and the opposite wire-check member, or refreshes
        ' one side of a contact already recorded; a call with any null argument does nothing.
        If contactPoints Is Nothing OrElse
            opposite Is Nothing OrElse
            participantPoint Is Nothing OrElse
            externalPoint Is Nothing Then
            Return
        End If

        ' A contact counts as already recorded when it names the same opposite object (compared
        ' with Is, not by PanelID and MemberNum) and either of its points is close to the new one.
        ' A second report of the same joint from either side therefore merges instead of adding a
        ' duplicate.
        Dim existingContactPoint As ConnectionPair = contactPoints.FirstOrDefault(Function(c As ConnectionPair) c.ExternalMember Is opposite AndAlso
                                                                                     (ArePointsClose(c.ParticipantPoint, participantPoint) OrElse
                                                                                      ArePointsClose(c.ExternalPoint, externalPoint)))
        If existingContactPoint Is Nothing Then
            contactPoints.Add(
                New ConnectionPair(opposite, participantPoint, externalPoint))
            DebugLog.WriteDebug(AppGlobals.LoggerFor(ILang.LANGSTR11625),
                                         ILang.LANGSTR10531,
                                         opposite.Name,
                                         participantPoint.x,
                                         participantPoint.y,
                                         participantPoint.z,
                                         externalPoint.x,
                                         externalPoint.y,
                                         externalPoint.z)
        Else
            ' Only the side chosen by isPlayer is replaced; the other side keeps the point from
            ' the earlier report.
            If isPlayer Then
                existingContactPoint.ParticipantPoint = New Point3(participantPoint)
            Else
                existingContactPoint.ExternalPoint = New Point3(externalPoint)
            End If
            DebugLog.WriteDebug(AppGlobals.LoggerFor(ILang.LANGSTR11625),
                                         ILang.LANGSTR10532,
                                         opposite.Name,
                                         isPlayer,
                                         existingContactPoint.ParticipantPoint.x,
                                         existingContactPoint.ParticipantPoint.y,
                                         existingContactPoint.ParticipantPoint.z,
                                         existingContactPoint.ExternalPoint.x,
                                         existingContactPoint.ExternalPoint.y,
                                         existingContactPoint.ExternalPoint.z)
        End If
    End Sub

    ''' <summary>
    ''' Validate that all candidate WC members have exactly one matching panel member
    ''' attached at their contact locations.
    ''' </summary>
    Private Shared Function ValidateAttachment(panelMembers As IReadOnlyList(Of Pat_IFC_Member),
                                     wireCheckMembers As IReadOnlyList(Of Pat_IFC_Member),
                                     contactPoints As IReadOnlyList(Of ConnectionPair),
                                     cabPoint As Point3) As String

        ' Remove the existing connections to the panel and wire-check members from the panel members:
        For Each player As Pat_IFC_Member In panelMembers
            ' Strips from every panel anchor the references to any panel member and to any
            ' external member of contactPoints, so rebuilding does not leave stale or doubled
            ' links. References to other members are kept and null references are dropped.
            For Each purple As IFCMemberConnectionAnchor In If(
                player.IFCConnectionAnchors, New List(Of IFCMemberConnectionAnchor))
                If Not purple Is Nothing Then
                    purple.Connections = If(purple.Connections, New List(Of IFCMemberConnectionReference)).
                        Where(Function(r As IFCMemberConnectionReference) r IsNot Nothing AndAlso
                                  Not panelMembers.Any(Function(m As Pat_IFC_Member) m.PanelID = r.PanelID AndAlso m.MemberNum = r.MemberNum) AndAlso
                                  Not contactPoints.Any(Function(cp As ConnectionPair) cp.ExternalMember.PanelID = r.PanelID AndAlso cp.ExternalMember.MemberNum = r.MemberNum)).ToList
                End If
            Next
        Next

        ' Remove the panel connections from the wire-check members:
        For Each opposite As Pat_IFC_Member In contactPoints.Select(Function(cp As ConnectionPair) cp.ExternalMember).Distinct
            ' Each external member is cleaned once even when several contacts share it. Only
            ' references to panel members are removed, so links between wire-check members
            ' survive.
            For Each green As IFCMemberConnectionAnchor In If(
                opposite.IFCConnectionAnchors, New List(Of IFCMemberConnectionAnchor))
                If Not green Is Nothing Then
                    green.Connections = If(green.Connections, New List(Of IFCMemberConnectionReference)).
                        Where(Function(r As IFCMemberConnectionReference) r IsNot Nothing AndAlso
                                  Not panelMembers.Any(Function(m As Pat_IFC_Member) m.PanelID = r.PanelID AndAlso m.MemberNum = r.MemberNum)).ToList
                End If
            Next
        Next

        ' Refreshes the stations of anchors already on the panel members so they match the current
        ' paths before any contact is placed.
        For Each orange As Pat_IFC_Member In panelMembers
            UpdateStationValues(orange)
        Next

        For Each contactPoint As ConnectionPair In contactPoints

            ' Determine the location of the contact in relation to the panel members.
            Dim kcStation As Decimal = 0D
            Dim stationToKC As Point3 = Nothing
            Dim participantStation As Decimal = 0D
            Dim stationToParticipant As Point3 = Nothing

            ' Only panelMembers(0) and panelMembers(1) are tested, so the list needs at least two
            ' entries. A contact within tolerance of both paths is rejected as ambiguous, and one
            ' on neither path is logged and rejected. Either failure returns at once, leaving in
            ' place the anchors already made for earlier contacts in this loop and skipping the
            ' end anchors.
            Dim part1DistFound = TryGetStation(panelMembers(0), contactPoint.ParticipantPoint, kcStation, stationToKC)
            Dim part2DistFound = TryGetStation(panelMembers(1), contactPoint.ParticipantPoint, participantStation, stationToParticipant)

            Dim participant As Pat_IFC_Member = Nothing
            Dim participantStationMM As Decimal = 0D
            Dim stationPoint As Point3 = Nothing
            If part1DistFound AndAlso part2DistFound Then
                Return ILang.LANGSTR10533
            ElseIf part1DistFound Then
                participant = panelMembers(0)
                participantStationMM = kcStation
                stationPoint = stationToKC
            ElseIf part2DistFound Then
                participant = panelMembers(1)
                participantStationMM = participantStation
                stationPoint = stationToParticipant
            Else
                DebugLog.WriteDebug(AppGlobals.LoggerFor(ILang.LANGSTR11623),
                                             ILang.LANGSTR10534,
                                             contactPoint.ExternalMember.Name,
                                             contactPoint.ParticipantPoint.x,
                                             contactPoint.ParticipantPoint.y,
                                             contactPoint.ParticipantPoint.z,
                                             panelMembers(0).Name,
                                             panelMembers(1).Name)
                Return ILang.LANGSTR10535
            End If

            ' Add the connection point to the panel member
            DebugLog.WriteDebug(AppGlobals.LoggerFor(ILang.LANGSTR11623),
                                         ILang.LANGSTR10536,
                                         contactPoint.ExternalMember.Name,
                                         participant.Name,
                                         participantStationMM,
                                         stationPoint.x,
                                         stationPoint.y,
                                         stationPoint.z,
                                         contactPoint.ExternalPoint.x,
                                         contactPoint.ExternalPoint.y,
                                         contactPoint.ExternalPoint.z)

            ' One id serves both as the panel-side anchor's id and as the target stored in the
            ' wire-check side's reference. It is built from the projected station point rather
            ' than the raw contact point.
            Dim sharedAnchorId As String =
                BuildAnchorId(participant, contactPoint.ExternalMember, stationPoint)
            ' EnsureAnchor reuses any anchor already close to the station point, so two contacts
            ' landing on the same spot share one panel anchor, whose id and station are
            ' overwritten by the later contact.
            Dim participantAnchor As IFCMemberConnectionAnchor =
                EnsureAnchor(participant,
                                                            participantStationMM,
                                                            stationPoint,
                                                            sharedAnchorId)

            ' Add a corresponding anchor for the WC
            Dim exteranlAnchor As IFCMemberConnectionAnchor = FindOrCreateAnchor(contactPoint.ExternalMember, contactPoint.ExternalPoint, participant)

            ' FindOrCreateAnchor gives Nothing when the external point is neither close to an
            ' existing anchor nor on the external member's path; the panel anchor created above
            ' stays in that case.
            If exteranlAnchor Is Nothing Then Return ILang.LANGSTR10537

            ' Add the panel connection into the wire-check
            EnsureConnectionReference(participantAnchor, contactPoint.ExternalMember, exteranlAnchor.AnchorID)

            ' Add the Wire-Check connection into the panel.
            EnsureConnectionReference(exteranlAnchor, participant, participantAnchor.AnchorID)

        Next

        ' cabPoint is treated as the point where the two panel members meet. Each member's port is
        ' Start if its start lies close to cabPoint and End otherwise.
        Dim part1CP As BelneRex.IFCMemberTopologyPort = GetNearestPort(panelMembers(0), cabPoint)
        Dim part2CP As BelneRex.IFCMemberTopologyPort = GetNearestPort(panelMembers(1), cabPoint)

        ' Add the shared contact points to the panel members
        Dim part1Anchor As IFCMemberConnectionAnchor = CreateEndAnchor(panelMembers(0), part1CP, cabPoint)
        Dim part2Anchor As IFCMemberConnectionAnchor = CreateEndAnchor(panelMembers(1), part2CP, cabPoint)

        ' Add connections between the two anchors.
        EnsureConnectionReference(part1Anchor, panelMembers(1), part2Anchor.AnchorID)
        ' The two end anchors reference each other, so the panel members are linked at the shared
        ' point as well as through the wire-check members.
        EnsureConnectionReference(part2Anchor, panelMembers(0), part1Anchor.AnchorID)

        ' Wire-check anchors left with no references after the clean-up are discarded, and the
        ' rest are ordered by station before RebuildConnections runs on the member.
        For Each pm As Pat_IFC_Member In wireCheckMembers
            pm.IFCConnectionAnchors =
                If(pm.IFCConnectionAnchors, New List(Of IFCMemberConnectionAnchor)).
                Where(Function(c As IFCMemberConnectionAnchor) c IsNot Nothing AndAlso c.Connections IsNot Nothing AndAlso c.Connections.Any).
                OrderBy(Function(b As IFCMemberConnectionAnchor) b.StationMillimeters).ToList
            RebuildConnections(pm)
        Next

        ' Success returns this message rather than String.Empty, unlike ValidateConnections.
        Return ILang.LANGSTR10328
    End Function

    ''' <summary>
    ''' Update the IFC Connection Anchors to indicate the station mm value from the start of the path.
    ''' </summary>
    Private Shared Sub UpdateStationValues(player As Pat_IFC_Member)
        ' An anchor with no point, or one whose point is not within TryGetStation's tolerance of
        ' the path, keeps its previous StationMillimeters.
        For Each panelAnchor As IFCMemberConnectionAnchor In If(
            player.IFCConnectionAnchors, New List(Of IFCMemberConnectionAnchor))
            If Not panelAnchor Is Nothing AndAlso
                        Not panelAnchor.Point Is Nothing Then
                Dim cp_station As Decimal = 0D
                Dim cp_loc As Point3 = Nothing
                If Not TryGetStation(player, panelAnchor.Point, cp_station, cp_loc) Then
                    Continue For
                End If
                panelAnchor.StationMillimeters = cp_station
            End If
        Next
    End Sub

    ''' <summary>
    ''' Only the start point is compared, so any point not close to the start, even one far from
    ''' both ends, yields End.
    ''' </summary>
    Private Shared Function GetNearestPort(mem As Pat_IFC_Member, point As Point3) As BelneRex.IFCMemberTopologyPort
        If ArePointsClose(GetPortPoint(mem,
                                      BelneRex.IFCMemberTopologyPort.Start), point) Then
            Return BelneRex.IFCMemberTopologyPort.Start
        Else
            Return BelneRex.IFCMemberTopologyPort.End
        End If
    End Function

    Private Shared Function CreateEndAnchor(mem As Pat_IFC_Member,
                                          cp As BelneRex.IFCMemberTopologyPort,
                                          point As Point3) As IFCMemberConnectionAnchor
        ' An anchor at Start gets station 0, and one at End gets the member's GetPathLength.
        Dim stationMm As Decimal = If(
            cp = BelneRex.IFCMemberTopologyPort.Start, 0D, GetPathLength(mem))
        ' The id depends only on the member's node id and which end is used, so repeated calls for
        ' the same end produce the same id.
        Dim anchorId As String = String.Format(ILang.LANGSTR10538,
                                                                    GetNodeId(mem),
                                                                    If(
            cp = BelneRex.IFCMemberTopologyPort.Start, ILang.LANGSTR2473, ILang.LANGSTR2474))
        Return EnsureAnchor(mem, stationMm, point, anchorId)
    End Function

    ''' <summary>
    ''' Returns the anchor on mem that lies close to point, creating one if none exists. A match is
    ''' found by position, not by id, and a matched anchor has its id, station and point overwritten
    ''' while its existing references are kept; a null Connections list becomes an empty one.
    ''' </summary>
    Private Shared Function EnsureAnchor(mem As Pat_IFC_Member,
                                         stationMm As Decimal,
                                         point As Point3,
                                         anchorId As String) As IFCMemberConnectionAnchor
        ' Creating the list here lets the search and the Add below work on members that had no
        ' anchors yet.
        If mem.IFCConnectionAnchors Is Nothing Then
            mem.IFCConnectionAnchors = New List(Of IFCMemberConnectionAnchor)
        End If

        Dim anchor As IFCMemberConnectionAnchor = mem.IFCConnectionAnchors.
            FirstOrDefault(Function(a As IFCMemberConnectionAnchor) a IsNot Nothing AndAlso
                                                                     a.Point IsNot Nothing AndAlso
                                                                     ArePointsClose(a.Point, point))
        If anchor Is Nothing Then
            anchor = New IFCMemberConnectionAnchor With {.AnchorID = anchorId, .StationMillimeters = stationMm, .Point = New Point3(point)}
            mem.IFCConnectionAnchors.Add(anchor)
        Else
            anchor.AnchorID = anchorId
            anchor.StationMillimeters = stationMm
            anchor.Point = New Point3(point)
            If anchor.Connections Is Nothing Then
                anchor.Connections = New List(Of IFCMemberConnectionReference)
            End If
        End If
        Return anchor
    End Function

    ''' <summary>
    ''' Unlike EnsureAnchor, an existing anchor close to point is returned untouched, keeping its
    ''' id, station and references. A new anchor is made only when point lies within TryGetStation's
    ''' tolerance of the path.
    ''' </summary>
    Private Shared Function FindOrCreateAnchor(mem As Pat_IFC_Member, point As Point3, opposite As Pat_IFC_Member) As IFCMemberConnectionAnchor

        If mem.IFCConnectionAnchors Is Nothing Then
            mem.IFCConnectionAnchors = New List(Of IFCMemberConnectionAnchor)
        End If

        Dim existingAnchor As IFCMemberConnectionAnchor =
            (From cm In mem.IFCConnectionAnchors
             Where Not cm Is Nothing AndAlso
                                    Not cm.Point Is Nothing AndAlso
                                    ArePointsClose(cm.Point, point)).FirstOrDefault

        If Not existingAnchor Is Nothing Then Return existingAnchor

        ' Only create an anchor where the point lies on the centerline.
        Dim station As Decimal = 0D
        Dim closestPoint As Point3 = Nothing
        ' The new anchor stores the given point, not closestPoint, together with the station of
        ' its projection. A point 0.01 off the centerline (0.0001 squared) passes this check and
        ' is stored as given.
        If Not TryGetStation(mem, point, station, closestPoint) Then
            Return Nothing
        End If

        Dim anchorId As String =
            BuildAnchorId(mem, opposite, point)
        Return EnsureAnchor(mem, station, point, anchorId)
    End Function

    ''' <summary>
    ''' Keeps one reference to mem on connectionAnchor, keyed by PanelID and MemberNum, and
    ''' refreshes its class, surface and target anchor id on every call. Calling it twice for the
    ''' same pair therefore updates the reference rather than duplicating it.
    ''' </summary>
    Private Shared Sub EnsureConnectionReference(connectionAnchor As IFCMemberConnectionAnchor, mem As Pat_IFC_Member, anchorID As String)
        If connectionAnchor Is Nothing OrElse mem Is Nothing Then Return
        If connectionAnchor.Connections Is Nothing Then
            connectionAnchor.Connections = New List(Of IFCMemberConnectionReference)
        End If

        Dim existingRef As IFCMemberConnectionReference = connectionAnchor.Connections.
            FirstOrDefault(Function(c As IFCMemberConnectionReference) c.PanelID = mem.PanelID AndAlso c.MemberNum = mem.MemberNum)
        If existingRef Is Nothing Then
            existingRef = New IFCMemberConnectionReference With {.PanelID = mem.PanelID, .MemberNum = mem.MemberNum}
            connectionAnchor.Connections.Add(existingRef)
        End If

        existingRef.MClass = mem.MClass
        existingRef.Surface = CType(mem, Pat_Member).Surface
        ' A null anchorID is replaced by ILang.LANGSTR231 instead of being stored.
        existingRef.TargetAnchorID = If(anchorID, ILang.LANGSTR231)
    End Sub

    ' Use a hash for the looks of it.
    Private Shared Function BuildAnchorId(source As Pat_IFC_Member,
                                     target As Pat_IFC_Member,
                                     locationPt As Point3) As String
        ' Only the location feeds the hash, each coordinate formatted with the invariant culture
        ' so the text does not change with the machine's regional settings. The same formatted
        ' coordinates give the same hash, while the same two members joined at different points
        ' get different ids.
        Dim aspectInput As String =
            String.Join(ILang.Ui,
                        locationPt.x.ToString(TIConstants.X.D3, CultureInfo.InvariantCulture),
                        locationPt.y.ToString(TIConstants.X.D3, CultureInfo.InvariantCulture),
                        locationPt.z.ToString(TIConstants.X.D3, CultureInfo.InvariantCulture))
        Using hasher As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create()
            ' The MD5 digest is Base64 encoded, its trailing '=' padding is removed and two
            ' characters are substituted. The result goes into the formatted id together with both
            ' node ids.
            Dim hash As String = System.Convert.ToBase64String(hasher.ComputeHash(System.Text.Encoding.UTF8.GetBytes(aspectInput))).
                TrimEnd("="c).Replace(ILang.OX, ILang.SY).Replace(ILang.Ny, ILang.TV)

            Return String.Format(ILang.LANGSTR10502,
                    GetNodeId(source), GetNodeId(target), hash)
        End Using
    End Function

    ''' <summary>
    ''' Returns true if the point lies on the path of the member, together with its
    ''' station from the start of the path and the closest point on the path.
    ''' </summary>
    ''' <param name="station">The distance along the path to the closest point.</param>
    ''' <param name="stationPoint">The closest point on the path.</param>
    ''' <returns></returns>
    Friend Shared Function TryGetStation(mem As Pat_IFC_Member, loc As Point3, ByRef station As Decimal, ByRef stationPoint As Point3) As Boolean
        ' centerlineDistance is a squared distance, so the 0.0004 limit accepts points up to 0.02
        ' from the path. A point 0.015 away (0.000225) is on the path, and one 0.03 away (0.0009)
        ' is not. station and stationPoint are still filled in when only the limit fails.
        Dim centerlineDistance As Decimal = Decimal.MaxValue
        Return ProjectOntoPath(mem, loc, station, stationPoint, centerlineDistance) AndAlso
            centerlineDistance <= 0.0004D
    End Function

    ''' <summary>
    ''' Project the point onto the path of the member. Returns the station and the closest point along the path,
    ''' and the squared distance from the point to the path. Returns false if there is no path to project onto.
    ''' </summary>
    ''' <returns></returns>
    Private Shared Function ProjectOntoPath(mem As Pat_IFC_Member,
                                      loc As Point3,
                                      ByRef station As Decimal,
                                      ByRef stationPoint As Point3,
                                      ByRef centerlineDistance As Decimal) As Boolean

        ' The ByRef outputs are reset first, so a failed call leaves station 0 and stationPoint
        ' Nothing; centerlineDistance is left unchanged when the call returns before the loop.
        station = 0D
        stationPoint = Nothing
        If mem Is Nothing OrElse loc Is Nothing Then Return False

        Dim cps As List(Of Point3) = mem.GetOrderedIFCPathPoints
        If cps.Count < 2 Then Return False

        centerlineDistance = Decimal.MaxValue
        Dim prevStation As Decimal = 0D
        ' Walks each segment of the ordered path, with prevStation holding the length of all
        ' earlier non-zero segments, so the best station is measured from the path start.
        For i As Integer = 1 To cps.Count - 1
            Dim pr0 = cps(i - 1)
            Dim pr1 = cps(i)
            Dim px = pr1.x - pr0.x
            Dim py = pr1.y - pr0.y
            Dim pz = pr1.z - pr0.z
            Dim p2 = px * px + py * py + pz * pz
            ' Zero-length segments from repeated points are skipped and add nothing to the
            ' station.
            If p2 > 0D Then
                ' t places the projection along the segment. For a segment from (0,0,0) to
                ' (10,0,0) and loc (4,3,0), t = 40/100 = 0.4, which gives the point (4,0,0),
                ' squared distance 9 and station prevStation + 4.
                Dim t = ((loc.x - pr0.x) * px + (loc.y - pr0.y) * py + (loc.z - pr0.z) * pz) / p2
                ' Special handling for 1st and last path point.
                t = Math.Max(0D, Math.Min(1D, t))
                ' After clamping, a point beyond either end projects onto that endpoint: loc
                ' (-2,1,0) on the segment above gives t = -0.2, clamped to 0, so the projection is
                ' (0,0,0).
                Dim projPoint = New Point3(pr0.x + px * t, pr0.y + py * t, pr0.z + pz * t, String.Empty)
                Dim distToTarget As Decimal = projPoint.DistanceSquared(loc)
                ' The segment length is found through Double and converted back to Decimal, so
                ' stations carry Double precision.
                Dim pathLength As Decimal = CDec(System.Math.Sqrt(CDbl(p2)))
                ' Strict less-than keeps the first segment found when two are equally close.
                If distToTarget < centerlineDistance Then
                    centerlineDistance = distToTarget
                    station = prevStation + pathLength * t
                    stationPoint = projPoint
                End If
                prevStation += pathLength
            End If
        Next i
        Return Not stationPoint Is Nothing AndAlso centerlineDistance <> Decimal.MaxValue
    End Function

    ''' <summary>
    ''' Update all of the IFC Connection anchors and the related references for a given member to
    ''' point to the mapped output members.
    ''' </summary>
    ''' <param name="memEnum"></param>
    Private Shared Sub RemapConnections(memEnum As IEnumerable(Of Pat_IFC_Member), outputMappings As IReadOnlyList(Of OutputMapping))
        ' Works on the list returned by FilterValidMembers rather than on memEnum, so every later
        ' pass sees the same members.
        Dim listCopy As List(Of Pat_IFC_Member) = FilterValidMembers(memEnum)
        For Each mem As Pat_IFC_Member In listCopy
            ' Replaces the member's anchor list with the one from GetMemberIFCConnectionAnchorList
            ' before its references are rewritten.
            mem.IFCConnectionAnchors = GetMemberIFCConnectionAnchorList(mem)

            ' Endpoint connections and beam ids are remapped using the coordinates of the end they
            ' belong to.
            RemapConnections(CType(mem, Pat_Member).StartIFCMemConnect, New Point3(mem.StartX, mem.StartY, mem.StartZ, ILang.LANGSTR11), outputMappings)
            RemapConnections(CType(mem, Pat_Member).EndIFCMemConnect, New Point3(mem.EndX, mem.EndY, mem.EndZ, ILang.LANGSTR11), outputMappings)

            mem.PrimStartConnBeamID = RemapConnection(mem.PrimStartConnBeamID, New Point3(mem.StartX, mem.StartY, mem.StartZ, ILang.LANGSTR11), outputMappings)
            mem.PrimEndConnBeamID = RemapConnection(mem.PrimEndConnBeamID, New Point3(mem.EndX, mem.EndY, mem.EndZ, ILang.LANGSTR11), outputMappings)

            RemapConnections(mem.SecStartConnBeamIDs, New Point3(mem.StartX, mem.StartY, mem.StartZ, ILang.LANGSTR11), outputMappings)
            RemapConnections(mem.SecEndConnBeamIDs, New Point3(mem.EndX, mem.EndY, mem.EndZ, ILang.LANGSTR11), outputMappings)

            For Each cp As IFCMemberConnectionAnchor In If(mem.IFCConnectionAnchors, New List(Of IFCMemberConnectionAnchor))
                If cp Is Nothing Then Continue For
                For Each pr As IFCMemberConnectionReference In If(cp.Connections, New List(Of IFCMemberConnectionReference))
                    If pr Is Nothing Then Continue For
                    ' References that get no mapping from CreateMemberGroup are left unchanged.
                    Dim mapping As OutputMapping = CreateMemberGroup(pr.PanelID, pr.MemberNum, outputMappings)
                    If mapping Is Nothing Then Continue For
                    ' Pick the output member closest to the anchor point.
                    Dim km As Pat_IFC_Member = PickOutputMember(mapping, cp.Point)
                    ' The reference is rewritten in place to the chosen output member, including
                    ' its class and surface.
                    pr.PanelID = km.PanelID
                    pr.MemberNum = km.MemberNum
                    pr.MClass = km.MClass
                    pr.Surface = CType(km, Pat_Member).Surface
                Next
            Next
            RebuildConnections(mem)
        Next

        ' ConnectMemberAnchors runs over the whole list after each member's references are
        ' rewritten. RebuildConnections then runs again for every member, so each one is rebuilt
        ' from the anchors as that call leaves them.
        ConnectMemberAnchors(listCopy)

        For Each mem As Pat_IFC_Member In listCopy
            RebuildConnections(mem)
        Next
    End Sub

End Class
End Namespace
