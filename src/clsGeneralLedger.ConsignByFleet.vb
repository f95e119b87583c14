' Splits a consignment's invoice amounts across general-ledger cost centres for the head office,
' the consignment's depot and the fleets that carried it. Each amount is negated and added into a
' caller-supplied dictionary keyed by "SALES." or "EXTRA_CHARGES." plus the resolved GL account ID
' and location ID. GetDistribution_ConsignByFleet drives the work: it resolves the office and
' depot cost centres, has PopulateFleetCostCentres build a fleet cost-centre list from the
' consignment's manifests, has PopulateDistribByFleetExtraCharges post the extra charges, and then
' posts the sales subtotal. Account lookups go through GetGLAccountIDByAccount_CostCentre, which
' shares one per-call cache and returns 0 on a miss; each caller turns that 0 into a False result.
' Any gap between a source amount and the sum of its rounded shares is posted again to the office
' or depot entry. The WMS invoice override only initialises and delegates.
Imports AdvancedTextBox
Imports DBConnector.DBConnection
Imports DBStructure
Imports ICS_Enums
Imports System.Data.SqlClient

Partial Public Class clsGeneralLedger
    Inherits ClientSpecificInterface.clsGeneralLedger

#Region "Broker Invoice Distribution"
    ''' <summary>
    ''' Returns False, with a message already shown, as soon as any cost centre or GL account cannot
    ''' be resolved, so the caller must treat a False result as an unusable distribution.
    ''' </summary>
    Private Function GetDistribution_ConsignByFleet(ByVal typConsignment As DBStructure.cls_TMS_Consignment, ByVal lDepotID As Long, ByVal lGLLocationID As Long, ByVal dicDistributionDetail As Dictionary(Of String, Decimal), ByVal lFuelLevyID As Long, ByVal lSalesGLAccountID As Long) As Boolean
        Try
            Dim lHeadOffice_GLCostCentreID As Long
            Dim strDistributionDetailCode As String = ""

            Dim decCNSubTotalLessMinimum As Decimal
            Dim decLineTotal As Decimal
            Dim lGLAccountID As Long
            Dim lstFleetCostCentres As New List(Of Long)
            Dim lstFleetIDs As New List(Of Long)

            Dim intLineCounter As Integer
            Dim lDepotGLCostCentreID As Long
            Dim decPercentageOffice, decPercentageDepot, decFleetPerc, decTotalPosted As Decimal
            'Stores the account and the costcentre id
            Dim dicAccountCache As New Dictionary(Of String, Long)

            ' A stored value of 0 or an unset preference falls back to 30 percent, so 0 itself can
            ' never be configured. The same office percentage is also used to split every non-fuel
            ' extra charge.
            decPercentageOffice = CDec(_typClientPref_DebtorInvDist.GetValue_DefaultValue("FLEET_DISTRIB_OFFICE_PERC"))
            If decPercentageOffice = 0 Then decPercentageOffice = 30
            decPercentageDepot = CDec(_typClientPref_DebtorInvDist.GetValue_DefaultValue("FLEET_DISTRIB_DEPOT_PERC"))
            If decPercentageDepot = 0 Then decPercentageDepot = 4

            ' Nothing has been posted yet, so an early failure here leaves the dictionary
            ' untouched.
            If Not SetHeadOffice_GLCostCentreID(lHeadOffice_GLCostCentreID) Then
                Return False
            End If

            'Get the depot of the consignment
            lDepotGLCostCentreID = GetDepot_GLCostCentreID(lDepotID)

            ' A value below 1 means the depot has no cost centre. The depot record is loaded only
            ' so that its code can be named in the warning.
            If lDepotGLCostCentreID < 1 Then
                Dim typDepot As DBStructure.cls_TMS_Depot = clsTMS_Depot.GetTMS_Depot(lDepotID, gtypConnection, False)
                gchlHandler.MLMsg_Handler("ConsignDistribution_7", MsgBoxStyle.Exclamation, typDepot.Code)
                Return False
            End If

            'Populate fleet based cost centre information
            If Not PopulateFleetCostCentres(typConsignment, lstFleetIDs, lstFleetCostCentres) Then
                Return False
            End If

            'Compile cost centres
            If Not PopulateDistribByFleetExtraCharges(typConsignment, dicAccountCache, lSalesGLAccountID, lFuelLevyID, lGLLocationID, lDepotGLCostCentreID, dicDistributionDetail, lstFleetCostCentres, lHeadOffice_GLCostCentreID, decPercentageOffice) Then
                ' The extra charge step writes into dicDistributionDetail as it goes, so a failure
                ' partway through can leave some EXTRA_CHARGES entries already added.
                Return False
            End If

            decTotalPosted = 0
            ' The base for the sales split starts from the consignment subtotal. Only the first
            ' extra charge line carrying the new-consignment minimum charge ID is added to it, so
            ' a line total of -100 on a 1000 subtotal gives a base of 900.
            decCNSubTotalLessMinimum = typConsignment.SubTotal

            ' ExtraChargeLines is the array that PopulateDistribByFleetExtraCharges just reloaded
            ' from the database, which is why the extra charge step must run before this loop.
            For intLineCounter = 0 To typConsignment.ExtraChargeLines.Length - 1
                If typConsignment.ExtraChargeLines(intLineCounter).ChargeID = _lNewCNMinimumID Then
                    decCNSubTotalLessMinimum = CDec(CDbl(decCNSubTotalLessMinimum) + typConsignment.ExtraChargeLines(intLineCounter).Total)
                    Exit For
                End If
            Next

            'We get the sales account default
            'First we get the Sales Specifier
            Dim lSalesAccountID As Long = clsGL_AccountFunction.GetFMS_GL_Account(lSalesGLAccountID, gtypConnection).AccountID

            'Depot portion
            decLineTotal = gcmlFunction.RoundNumber(decCNSubTotalLessMinimum * (decPercentageDepot / 100), -1)
            ' decTotalPosted accumulates every rounded share so that any rounding gap can be
            ' detected and posted at the end.
            decTotalPosted += decLineTotal

            ' Looks up the GL account that pairs the base sales account with the depot cost
            ' centre. A result of 0 means no such account exists, and the lookup has already
            ' warned the user.
            lGLAccountID = GetGLAccountIDByAccount_CostCentre(lSalesAccountID, lDepotGLCostCentreID, dicAccountCache)
            If lGLAccountID = 0 Then
                Return False
            End If
            ' Shares that resolve to the same GL account and location share one key, so their
            ' amounts merge rather than create duplicate entries.
            strDistributionDetailCode = "SALES." & lGLAccountID & "." & lGLLocationID

            If Not dicDistributionDetail.ContainsKey(strDistributionDetailCode) Then
                dicDistributionDetail.Add(strDistributionDetailCode, 0)
            End If
            ' Amounts are stored negated, and += adds to whatever an earlier posting left under
            ' the same key.
            dicDistributionDetail.Item(strDistributionDetailCode) += (decLineTotal * -1)

            'Head office
            decLineTotal = gcmlFunction.RoundNumber(decCNSubTotalLessMinimum * (decPercentageOffice / 100), -1)
            ' With the defaults the office takes 30 percent, so a base of 1000 posts 300 here
            ' after the depot's 40.
            decTotalPosted += decLineTotal

            lGLAccountID = GetGLAccountIDByAccount_CostCentre(lSalesAccountID, lHeadOffice_GLCostCentreID, dicAccountCache)
            If lGLAccountID = 0 Then
                Return False
            End If
            strDistributionDetailCode = "SALES." & lGLAccountID & "." & lGLLocationID

            If Not dicDistributionDetail.ContainsKey(strDistributionDetailCode) Then
                dicDistributionDetail.Add(strDistributionDetailCode, 0)
            End If
            dicDistributionDetail.Item(strDistributionDetailCode) += (decLineTotal * -1)

            'Divide the remainder among the fleet cost centres
            For intLineCounter = 0 To lstFleetCostCentres.Count - 1
                ' The remaining percentage is shared equally by list entries, not by distinct
                ' fleets. With defaults and a list [A, B, B], each entry gets 22 percent, so B
                ' receives 44 percent through one merged key.
                decFleetPerc = (100 - decPercentageDepot - decPercentageOffice) / lstFleetCostCentres.Count
                decLineTotal = gcmlFunction.RoundNumber(decCNSubTotalLessMinimum * (decFleetPerc / 100), -1)
                decTotalPosted += decLineTotal

                ' An empty fleet list skips this loop entirely, leaving the fleets' share to be
                ' caught by the difference check below.
                lGLAccountID = GetGLAccountIDByAccount_CostCentre(lSalesAccountID, lstFleetCostCentres(intLineCounter), dicAccountCache)
                If lGLAccountID = 0 Then
                    Return False
                End If
                strDistributionDetailCode = "SALES." & lGLAccountID & "." & lGLLocationID

                If Not dicDistributionDetail.ContainsKey(strDistributionDetailCode) Then
                    dicDistributionDetail.Add(strDistributionDetailCode, 0)
                End If
                dicDistributionDetail.Item(strDistributionDetailCode) += (decLineTotal * -1)
            Next

            'We compare the total against the dist detail and if different will use the head office cost centre
            If decTotalPosted <> decCNSubTotalLessMinimum Then

                ' The leftover goes to the head office key, so it merges with the office portion.
                ' With no fleets and a base of 1000, 340 is posted above and the remaining 660
                ' lands here, making the office total 960.
                decLineTotal = gcmlFunction.RoundNumber(decCNSubTotalLessMinimum - decTotalPosted, -1)
                lGLAccountID = GetGLAccountIDByAccount_CostCentre(lSalesAccountID, lHeadOffice_GLCostCentreID, dicAccountCache)
                If lGLAccountID = 0 Then
                    Return False
                End If
                strDistributionDetailCode = "SALES." & lGLAccountID & "." & lGLLocationID

                If Not dicDistributionDetail.ContainsKey(strDistributionDetailCode) Then
                    dicDistributionDetail.Add(strDistributionDetailCode, 0)
                End If
                dicDistributionDetail.Item(strDistributionDetailCode) += (decLineTotal * -1)
            End If

            Return True
        Catch ex As Exception
            ' The error handler reports the exception, and False tells the caller the distribution
            ' is incomplete.
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds one fleet and its cost centre per manifest line of the consignment, into two lists that
    ''' stay index-aligned. When there are exactly two lines, one fleet is added a second time so
    ''' that it gets a double share in the callers' equal split.
    ''' </summary>
    Private Function PopulateFleetCostCentres(ByVal typConsignment As DBStructure.cls_TMS_Consignment, ByVal lstFleetIDs As List(Of Long), ByVal lstFleetCostCentres As List(Of Long)) As Boolean
        Try
            'We check the manifest
            Dim drLines As DataRow() = clsManifestLine.GetManifestLinesAsDataRows("ConsignmentID = " & typConsignment.ID, gtypConnection, "")
            ' lFleetID is reset to 0 for each line, so a line whose manifest has neither a truck
            ' nor any fleet adds nothing.
            Dim lFleetID As Long

            Dim decTopKm As Decimal
            Dim typFleet As cls_Fleet
            Dim typManifest As cls_TMS_Manifest
            Dim lstManifestFleet As List(Of cls_TMS_ManifestFleet)

            For i As Integer = 0 To drLines.Length - 1
                lFleetID = 0

                'We assume they are fully manifested
                typManifest = clsTMS_Manifest.GetTMS_Manifest(CLng(drLines(i).Item("ManifestID")), gtypConnection, False)

                'We check if the route has a truck
                If typManifest.TruckID > 0 Then
                    ' A truck on the manifest takes precedence over the manifest's fleet list.
                    lFleetID = typManifest.TruckID
                Else
                    'We just assume it will be the first fleet
                    lstManifestFleet = clsTMS_ManifestFleet.GetManifestFleets(CLng(drLines(i).Item("ManifestID")), gtypConnection)
                    If lstManifestFleet.Count > 0 Then
                        ' Only the first fleet of the manifest is used, however many are attached.
                        lFleetID = lstManifestFleet(0).FleetID
                    End If
                End If

                If lFleetID > 0 Then
                    ' lstFleetIDs is kept parallel to lstFleetCostCentres, including the
                    ' duplicated entries added below.
                    lstFleetIDs.Add(lFleetID)

                    typFleet = clsFleet.GetFleet(lFleetID, gtypConnection)
                    ' A fleet without a cost centre stops the whole distribution, naming the fleet
                    ' number and registration in the warning.
                    If typFleet.GL_CostCentreID = 0 Then
                        gchlHandler.MLMsg_Handler("ConsignDistribution_6", MsgBoxStyle.Exclamation, typFleet.FleetNo, typFleet.RegistrationNo)
                        Return False
                    Else
                        'Select case on total lines, if 2 we gotta figure out splits
                        lstFleetCostCentres.Add(typFleet.GL_CostCentreID)

                        ' The weighting applies only to exactly two manifest lines. With one line,
                        ' or three or more, each fleet gets a single entry.
                        If drLines.Count = 2 Then
                            'Validate cost centre by km and add in depot
                            Dim typRouteHeader As cls_RouteHeader = clsRouteHeader.GetRouteHeader(typManifest.RouteCodeID, gtypConnection)
                            If i = 0 Then
                                ' The first line's route distance is kept for comparison. If the
                                ' first line produced no fleet, this never runs and decTopKm stays
                                ' 0, so the second line always takes the else branch below.
                                decTopKm = CDec(typRouteHeader.TotalKm)
                            Else
                                'The last one has the biggest km, the first will be the centrehub
                                If decTopKm > typRouteHeader.TotalKm Then
                                    ' The first route is longer, so the first fleet is duplicated
                                    ' at the front. Routes of 200 and 50 km give [A, A, B].
                                    lstFleetIDs.Insert(0, lstFleetIDs(0))
                                    lstFleetCostCentres.Insert(0, lstFleetCostCentres(0))
                                Else
                                    ' The second route is at least as long, so the second fleet is
                                    ' duplicated at the end. Routes of 50 and 200 km, or two equal
                                    ' routes, give [A, B, B].
                                    lstFleetIDs.Add(lFleetID)
                                    lstFleetCostCentres.Add(lstFleetCostCentres(lstFleetCostCentres.Count - 1))
                                End If
                            End If
                        End If
                    End If
                End If
            Next

            ' Reaching here means every fleet found had a cost centre, though the lists may still
            ' be empty.
            Return True
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reloads the consignment's extra charge lines and posts each one under "EXTRA_CHARGES." keys.
    ''' The fuel levy is split between the depot and the fleet entries. Every other non-zero charge,
    ''' except the two minimum charge types, is split between the office and a single fleet or the
    ''' line's own GL account.
    ''' </summary>
    Private Function PopulateDistribByFleetExtraCharges(ByVal typConsignment As DBStructure.cls_TMS_Consignment, ByVal dicAccountCache As Dictionary(Of String, Long), lSalesGLAccountID As Long, lFuelLevyID As Long, lGLLocationID As Long, lFromDepotCostCentreID As Long, ByVal dicDistributionDetail As Dictionary(Of String, Decimal), lstFleetCostCentres As List(Of Long), lOfficeCostCentreID As Long, decOfficePerc As Decimal) As Boolean
        Try
            Dim strDistributionDetailCode As String = ""
            Dim decFuelLevyPerc As Decimal

            'Sort out the fuel levy and use the office allocation, then distribute this among the fleet cost centres in this list
            Dim decLineTotal As Decimal
            Dim lGLAccountID As Long
            Dim lGLExtrachargeGLAccountID As Long

            Dim intLineCounter As Integer

            'Extra charges
            decFuelLevyPerc = CDec(_typClientPref_DebtorInvDist.GetValue_DefaultValue("FLEET_DISTRIB_DEPOT_FUEL_LEVY_PERC"))
            ' A stored 0 or unset preference falls back to 1 percent, which is the depot's share
            ' of the fuel levy.
            If decFuelLevyPerc = 0 Then decFuelLevyPerc = 1

            'Add extra charges
            typConsignment.ExtraChargeLines = clsConsignmentExtraCharge.GetConsignmentExtraCharges(typConsignment.ID)
            ' ExtraChargeLines has just been overwritten with a fresh database read on the
            ' consignment object itself. The caller relies on that replaced array afterwards.
            For intLineCounter = 0 To typConsignment.ExtraChargeLines.Length - 1
                With typConsignment.ExtraChargeLines(intLineCounter)
                    'GL Check
                    lGLExtrachargeGLAccountID = .GLAccountID

                    ' Lines without their own GL account fall back to the default sales GL
                    ' account.
                    If lGLExtrachargeGLAccountID = 0 Then
                        lGLExtrachargeGLAccountID = lSalesGLAccountID
                    End If
                    ' The GL account record is reduced to its base AccountID, which is then paired
                    ' with each target cost centre in turn.
                    Dim lExtraChargeAccountID As Long = clsGL_AccountFunction.GetFMS_GL_Account(lGLExtrachargeGLAccountID, gtypConnection).AccountID

                    'Fuel Levy which goes 100% to depot
                    If .ChargeID = lFuelLevyID Then
                        ' decLineTotal restarts at 0 for this charge and collects its rounded
                        ' shares for the remainder check.
                        decLineTotal = 0
                        Dim decExtraChargeTotal As Decimal = CDec(typConsignment.ExtraChargeLines(intLineCounter).Total)
                        Dim decApportionedAmt As Decimal = gcmlFunction.RoundNumber(decExtraChargeTotal * (decFuelLevyPerc / 100), -1)
                        decLineTotal += decApportionedAmt

                        'Depot
                        lGLAccountID = GetGLAccountIDByAccount_CostCentre(lExtraChargeAccountID, lFromDepotCostCentreID, dicAccountCache)
                        If lGLAccountID = 0 Then
                            Return False
                        End If
                        strDistributionDetailCode = "EXTRA_CHARGES." & lGLAccountID & "." & lGLLocationID

                        If Not dicDistributionDetail.ContainsKey(strDistributionDetailCode) Then
                            dicDistributionDetail.Add(strDistributionDetailCode, 0)
                        End If

                        decApportionedAmt = decApportionedAmt * -1
                        dicDistributionDetail.Item(strDistributionDetailCode) += decApportionedAmt

                        ' Each fleet entry gets an equal slice of what the depot does not take. An
                        ' empty fleet list makes this a Decimal division by zero, which the catch
                        ' below reports before returning False.
                        Dim decFleetAllocPerc As Decimal = (100 - decFuelLevyPerc) / lstFleetCostCentres.Count

                        'Divide the rest among the fleets
                        For x As Integer = 0 To lstFleetCostCentres.Count - 1
                            ' With the default 1 percent and two fleet entries, a 200 levy posts 2
                            ' to the depot and 99 to each fleet.
                            decApportionedAmt = gcmlFunction.RoundNumber(decExtraChargeTotal * (decFleetAllocPerc / 100), -1)
                            decLineTotal += decApportionedAmt

                            lGLAccountID = GetGLAccountIDByAccount_CostCentre(lExtraChargeAccountID, lstFleetCostCentres(x), dicAccountCache)
                            If lGLAccountID = 0 Then
                                Return False
                            End If
                            strDistributionDetailCode = "EXTRA_CHARGES." & lGLAccountID & "." & lGLLocationID

                            If Not dicDistributionDetail.ContainsKey(strDistributionDetailCode) Then
                                dicDistributionDetail.Add(strDistributionDetailCode, 0)
                            End If

                            decApportionedAmt = decApportionedAmt * -1
                            dicDistributionDetail.Item(strDistributionDetailCode) += decApportionedAmt
                        Next

                        'Check against total and post on remaining difference
                        If decLineTotal <> decExtraChargeTotal Then
                            ' Any rounding gap on the fuel levy is posted back to the depot entry.
                            decApportionedAmt = gcmlFunction.RoundNumber(decExtraChargeTotal - decLineTotal, -1)

                            lGLAccountID = GetGLAccountIDByAccount_CostCentre(lExtraChargeAccountID, lFromDepotCostCentreID, dicAccountCache)
                            If lGLAccountID = 0 Then
                                Return False
                            End If
                            strDistributionDetailCode = "EXTRA_CHARGES." & lGLAccountID & "." & lGLLocationID

                            If Not dicDistributionDetail.ContainsKey(strDistributionDetailCode) Then
                                dicDistributionDetail.Add(strDistributionDetailCode, 0)
                            End If

                            decApportionedAmt = decApportionedAmt * -1
                            dicDistributionDetail.Item(strDistributionDetailCode) += decApportionedAmt
                        End If

                    Else
                        ' Both minimum charge types are kept out of the extra charge split. The
                        ' caller folds the new-consignment minimum into the sales base instead.
                        If .ChargeID = _lMinimumInvAmtID Or .ChargeID = _lNewCNMinimumID Then Continue For 'Don't include these charges
                        If .Total = 0 Then Continue For 'Just in case

                        'GL Check
                        If lGLExtrachargeGLAccountID = 0 Then
                            lGLExtrachargeGLAccountID = lSalesGLAccountID
                        End If
                        lExtraChargeAccountID = clsGL_AccountFunction.GetFMS_GL_Account(lGLExtrachargeGLAccountID, gtypConnection).AccountID

                        decLineTotal = 0
                        Dim decExtraChargeTotal As Decimal = CDec(.Total)
                        ' The office takes the same percentage here as it does from the sales
                        ' subtotal.
                        Dim decApportionedAmt As Decimal = gcmlFunction.RoundNumber(decExtraChargeTotal * (decOfficePerc / 100), -1)
                        decLineTotal += decApportionedAmt

                        'Office
                        lGLAccountID = GetGLAccountIDByAccount_CostCentre(lExtraChargeAccountID, lOfficeCostCentreID, dicAccountCache)
                        If lGLAccountID = 0 Then
                            Return False
                        End If
                        strDistributionDetailCode = "EXTRA_CHARGES." & lGLAccountID & "." & lGLLocationID

                        If Not dicDistributionDetail.ContainsKey(strDistributionDetailCode) Then
                            dicDistributionDetail.Add(strDistributionDetailCode, 0)
                        End If

                        decApportionedAmt = decApportionedAmt * -1
                        dicDistributionDetail.Item(strDistributionDetailCode) += decApportionedAmt

                        'Caption exception
                        If ._UseCostCentreFlag = DBConnector.YesNoType.ctYes Then
                            ' When the line's cost-centre flag is Yes, its own GL account, or the
                            ' default sales GL account, is used directly with no cost-centre
                            ' lookup.
                            lGLAccountID = lGLExtrachargeGLAccountID
                        Else
                            ' The last list entry is always the fleet from the last manifest line
                            ' that had one, because duplicates are inserted only at the front or
                            ' after it. If the list is empty the index is out of range, and the
                            ' catch returns False.
                            lGLAccountID = GetGLAccountIDByAccount_CostCentre(lExtraChargeAccountID, lstFleetCostCentres(lstFleetCostCentres.Count - 1), dicAccountCache)
                            If lGLAccountID = 0 Then
                                Return False
                            End If
                        End If

                        ' With the default 30 percent office share, a charge of 100 posts 30 to
                        ' the office and 70 here.
                        decApportionedAmt = gcmlFunction.RoundNumber(((100 - decOfficePerc) / 100) * decExtraChargeTotal, -1)
                        decLineTotal += decApportionedAmt

                        strDistributionDetailCode = "EXTRA_CHARGES." & lGLAccountID & "." & lGLLocationID

                        If Not dicDistributionDetail.ContainsKey(strDistributionDetailCode) Then
                            dicDistributionDetail.Add(strDistributionDetailCode, 0)
                        End If

                        decApportionedAmt = decApportionedAmt * -1
                        dicDistributionDetail.Item(strDistributionDetailCode) += decApportionedAmt

                        'Check against total and post on remaining difference
                        If decLineTotal <> decExtraChargeTotal Then
                            ' Any rounding gap on a non-fuel charge is posted back to the office
                            ' entry.
                            decApportionedAmt = gcmlFunction.RoundNumber(decExtraChargeTotal - decLineTotal, -1)

                            lGLAccountID = GetGLAccountIDByAccount_CostCentre(lExtraChargeAccountID, lOfficeCostCentreID, dicAccountCache)
                            If lGLAccountID = 0 Then
                                Return False
                            End If
                            strDistributionDetailCode = "EXTRA_CHARGES." & lGLAccountID & "." & lGLLocationID

                            If Not dicDistributionDetail.ContainsKey(strDistributionDetailCode) Then
                                dicDistributionDetail.Add(strDistributionDetailCode, 0)
                            End If

                            decApportionedAmt = decApportionedAmt * -1
                            dicDistributionDetail.Item(strDistributionDetailCode) += decApportionedAmt
                        End If

                    End If
                End With
            Next

            Return True
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the ID of the GL account that joins a base account with a cost centre, or 0 when
    ''' none exists or the lookup throws. Every caller treats 0 as fatal.
    ''' </summary>
    Private Function GetGLAccountIDByAccount_CostCentre(ByVal lAccountID As Long, ByVal lCostCentreID As Long, ByVal dicAccountCache As Dictionary(Of String, Long)) As Long
        Try
            ' The cache key puts the cost centre first, for example "12.345" for cost centre 12
            ' and account 345. The dictionary is created per distribution run by
            ' GetDistribution_ConsignByFleet.
            If dicAccountCache.ContainsKey(lCostCentreID & "." & lAccountID) Then
                Return dicAccountCache.Item(lCostCentreID & "." & lAccountID)
            End If
            ' The ID is read from the account returned for this filter, and 0 is taken to mean
            ' that no account matches.
            Dim lReturn As Long = clsGL_AccountFunction.GetFMS_GL_Account("WHERE AccountID = " & lAccountID & " AND CostCentreID = " & lCostCentreID, gtypConnection).ID
            ' Misses are not cached, so each failed lookup queries the database again and shows
            ' the warning again. The codes are fetched only to make the warning readable.
            If lReturn = 0 Then
                Dim typAcc As New clsAccount
                Dim typCostCentre As New clsGLCostCentre
                Dim strAccountCode As String = ""
                Dim strCostCentreCode As String = ""
                typAcc.GetDetails(lAccountID, strAccountCode, "", "", "", AdvancedTextBox.eSearchField.ID, gtypConnection.chlHandler)
                typCostCentre.GetDetails(lCostCentreID, strCostCentreCode, "", "", "", AdvancedTextBox.eSearchField.ID, gtypConnection.chlHandler)
                gchlHandler.MLMsg_Handler("GLAccountNotFound", MsgBoxStyle.Exclamation, strAccountCode, strCostCentreCode)
            End If
            ' Only successful results are returned from here without entering the cache.
            Return lReturn
        Catch ex As Exception
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return 0
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Prepares the class state with Initialise and then delegates to the WMS invoice distribution
    ''' routine.
    ''' </summary>
    Public Overrides Function GetDistributionDetail_WMSInvoice(lDocTypeID As Long, lJournalHeaderID As Long, lGL_PeriodID As Long, typInvDetail As DBStructure.cls_FMS_InvoiceHeader) As DBStructure.cls_FMS_DistributionDetail()
        ' The zero-length array is what the caller gets if Initialise or the delegated call
        ' throws.
        Dim typDistFMS(-1) As cls_FMS_DistributionDetail

        Try
            Initialise()

            typDistFMS = GetWMSInvoiceDistribution(typInvDetail, lDocTypeID, lJournalHeaderID, lGL_PeriodID)

        Catch ex As Exception
            ' The error is reported, and execution falls through to return whatever the array held
            ' before the exception.
            gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typDistFMS
    End Function
End Class
