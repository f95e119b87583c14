Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports CommonLibrary.CommonLibraryFunctions
Imports ICS_Enums.Enums
Imports DBStructure
Imports System.Collections.Generic
Imports DBConnector.clsDBConnector
Imports ManageParameters
Imports ClientSpecificInterface
Imports Multilingual.Translate
Partial Public Class clsGeneralLedger
	Inherits ClientSpecificInterface.clsGeneralLedger

	''' <summary>
	''' Returns the G/L AccountID by Freight Type of a consignment.
	''' </summary>
	''' <param name="lConsignmentID">cls_TMS_Consignment.ID</param>
	''' <returns>cls_GL_Account.ID. 0 if no Account is found.</returns>
	''' <remarks>
	''' History
	''' 	14/07/2009	Created
	''' </remarks>
	Private Function GetSalesGLAccountByFreightTypeID(ByVal lConsignmentID As Long) As Long

		Dim lAccountID As Long = 0 'Initialise to No Account
		Dim typGL_MatrixSearch As ClientSpecificInterface.cls_GL_MatrixSearch

		Dim lFreightTypeID As Long
		Dim sMsg As String

		Try
			lFreightTypeID = clsConsignment.GetConsignment(lConsignmentID, gtypConnection, True).FreightTypeID

			typGL_MatrixSearch = New ClientSpecificInterface.cls_GL_MatrixSearch()
			' This uses matrix IDs set by Initialise, which this method does not call itself.
			typGL_MatrixSearch.GLMatrixTableTypeID_1 = _lMatrixTable_FreightTypeID
			typGL_MatrixSearch.GL_MatrixCodeID = _lSalesAcctByFreightTypeID 'Consignment  
			typGL_MatrixSearch.GL_MatrixTableID_1 = lFreightTypeID
			typGL_MatrixSearch.LocationID = -1
			typGL_MatrixSearch.AccountID = -1


			lAccountID = GetGL_AccountID(typGL_MatrixSearch)

			' A result of 0 means no matrix entry for this freight type. Its description is looked
			' up only so the message can name it.
			If lAccountID = 0 Then
				sMsg = ""
				sMsg = clsParamVar.GetValue(gtypConnection, sMATRIX_TABLE_FREIGHT_TYPE, ReturnTypes.CODE, lFreightTypeID, ReturnTypes.DESCRIPTION_1, False, False)
				gchlHandler.MLMsg_Handler("ConsDistribution_3", MsgBoxStyle.Exclamation, sMsg)
			End If

		Catch ex As Exception
			gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return lAccountID

	End Function

	''' <summary>
	''' Returns the G/L AccountID used for consolidated consignments.
	''' </summary>
	''' <returns>cls_GL_Account.ID. 0 if no Account is found.</returns>
	''' <remarks>
	''' History
	''' 	02/05/2010	Created
	''' </remarks>
	Public Function GetConsolidatedConsignSalesGLAccountID() As Long

		Dim lAccountID As Long = 0
		Dim typGL_MatrixSearch As ClientSpecificInterface.cls_GL_MatrixSearch

		Try
			' Initialise runs on first use, so the matrix code IDs are set before the search is
			' built.
			If _bInitialised = False Then
				Initialise()
			End If

			typGL_MatrixSearch = New ClientSpecificInterface.cls_GL_MatrixSearch()
			typGL_MatrixSearch.GL_MatrixCodeID = _lSalesAcctForConsolConsID
			typGL_MatrixSearch.LocationID = -1
			typGL_MatrixSearch.AccountID = -1

			lAccountID = GetGL_AccountID(typGL_MatrixSearch)

		Catch ex As Exception
			gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return lAccountID

	End Function

	''' <summary>
	''' Gets the Sales LocationID using Depot
	''' </summary>
	''' <param name="lFromDepotID">DepotID</param>
	''' <returns>Returns the cls_GL_Location.ID corresponding to the lFromDepotID</returns>
	''' <remarks> Used when Matrix is client specific
	'''  15/07/2010	    Created (Ref# 3.386 A)
	''' </remarks>
	Public Overrides Function GetSalesLocationID(ByVal lFromDepotID As Long) As Long
		Dim lLocationID As Long = 0 'Initialise the location to No location

		Dim typGL_MatrixSearch As ClientSpecificInterface.cls_GL_MatrixSearch

		Try

			If _bInitialised = False Then
				Initialise()
			End If

			typGL_MatrixSearch = New ClientSpecificInterface.cls_GL_MatrixSearch()
			typGL_MatrixSearch.GL_MatrixCodeID = _lSalesLocationID
			typGL_MatrixSearch.GLMatrixTableTypeID_1 = _lMatrixTable_DepotID
			typGL_MatrixSearch.GL_MatrixTableID_1 = lFromDepotID
			typGL_MatrixSearch.LocationID = -1
			typGL_MatrixSearch.AccountID = -1


			lLocationID = GetGL_LocationID(typGL_MatrixSearch)

			' The default sales location is used only when the depot lookup returned no location
			' and the default location option is on.
			If lLocationID = 0 And _bUseDefaultSalesLocation = True Then

				'No Location was found and we are using a Default Location
				lLocationID = GetDefaultSalesLocationID()

			End If


		Catch ex As Exception
			gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return lLocationID
	End Function

	''' <summary>
	''' Gets the Default Sales LocationID
	''' </summary>
	''' <returns>Returns the cls_GL_Location.ID corresponding to the Default account</returns>
	''' <remarks> Used when Matrix is client specific
	'''  06/08/2010	    Created (Ref: 3.386 B)
	''' </remarks>
	Public Function GetDefaultSalesLocationID() As Long
		Dim lLocationID As Long = 0 'Initialise the location to No location
		Dim typGL_MatrixSearch As ClientSpecificInterface.cls_GL_MatrixSearch

		Try

			If _bInitialised = False Then
				Initialise()
			End If

			typGL_MatrixSearch = New ClientSpecificInterface.cls_GL_MatrixSearch()
			typGL_MatrixSearch.GL_MatrixCodeID = _lDefaultSalesLocationID
			typGL_MatrixSearch.LocationID = -1
			typGL_MatrixSearch.AccountID = -1

			lLocationID = GetGL_LocationID(typGL_MatrixSearch)

		Catch ex As Exception
			gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return lLocationID
	End Function

	''' <summary>
	''' This function returns the correct distribution lines for a credit note.
	''' </summary>
	''' <param name="typInvDetail">The credit invoice</param>
	''' <param name="lDocTypeID">The document type ID of the invoice</param>
	''' <param name="lJournalHeaderID">The default journal header to use</param>
	''' <param name="lGLPeriodID">The period for the invoice</param>
	''' <returns>Array of FMS Distribution Details</returns>
	'''<remarks>
	''' Overwritten by Client
	''' 12/02/2010 Ref 3.356 - Created
	''' [10/03/2011]    Ref. 3.427 A - Source DAD changes, credit note changes.
	''' [06/22/2011]    Ref 3.508 A - VAT is now on GL rounded to 2 decimals.
	'''</remarks>
	Private Function GetDistribution_ConsignmentCredit(ByVal typInvDetail As cls_FMS_InvoiceHeader, ByVal lDocTypeID As Long, ByVal lJournalHeaderID As Long, ByVal lGLPeriodID As Long) As cls_FMS_DistributionDetail()

		Dim lTaxGLLocationID As Long
		Dim lTaxGLAccountID As Long
		Dim dicDistributionDetail As Hashtable
		Dim typDistributionDetail(-1) As cls_FMS_DistributionDetail
		Dim sKey As String
		Dim dAmount As Decimal
		Dim lCreditOnGLAccountID As Long
		Dim lCreditOnGLLocationID As Long

		Dim lTradeDebtorsGLAccountID As Long
		Dim lTradeDebtorsGLLocationID As Long
		Dim lCustomGroupID As Long

		Dim clsDefaultValue As clsDefaultValueVar
		Dim lAccountID As Long
		Dim lLocationID As Long
		Dim i As Integer
		Dim typCreditNote As cls_TMS_CNCredit
		Dim lLocationFromDepotID As Long

		Try
			clsDefaultValue = New clsDefaultValueVar(gtypConnection, UCase("Debtor"))

			dicDistributionDetail = New Hashtable()

			ReDim typDistributionDetail(-1)

			' Fetch the Tax AccountID
			If Not SetTax_GLAccountID_GLLocationID(lTaxGLAccountID, lTaxGLLocationID) Then
				Return typDistributionDetail
			End If

			' Fetches the TRADE_DEBTORS AccountID and LocationID.
			If Not SetTradeDebtors_GLAccountID_GLLocationID(lTradeDebtorsGLAccountID, lTradeDebtorsGLLocationID) Then
				Return typDistributionDetail
			End If

			' The parameter is compared with the YES code, so any other value keeps the default
			' trade debtors account.
			If Val(clsDefaultValue.GetValue("TRADEDEBTOR_BY_CUSTGROUP", clsDefaultValueVar.EnumReturnValue.PARAMETER_VALUE)) = clsYesNoVar.GetValue(gtypConnection, DBConnector.YesNoType.YES, ReturnTypes.CODE) Then
				'Retrieve the CustGroup of the Debtor.
				lCustomGroupID = clsDebtor.GetDebtor(typInvDetail.CustID, gtypConnection, True, False).CustomGroupID
				SetTradeDebtors_ByCustGroup(lCustomGroupID, lCreditOnGLAccountID, lCreditOnGLLocationID)

				' The customer group account replaces the default trade debtors account only when
				' both the account and the location were found.
				If lCreditOnGLAccountID > 0 And lCreditOnGLLocationID > 0 Then
					lTradeDebtorsGLAccountID = lCreditOnGLAccountID
					lTradeDebtorsGLLocationID = lCreditOnGLLocationID
				End If
			End If

			' The credit note is found through NumField1 of the first invoice line. The credit
			' note's own lines, tax and subtotal drive every amount below.
			typCreditNote = clsCNCredit.GetTMS_CNCredit(typInvDetail.InvoiceLines(0).NumField1, gtypConnection, True)

			'Consignment
			For i = 0 To typCreditNote.CreditLines.Length - 1

				lAccountID = typCreditNote.CreditLines(i)._GLAccountID

				With typCreditNote.CreditLines(i)
					lLocationFromDepotID = .DepotID

					lLocationID = GetSalesLocationID(lLocationFromDepotID)

					' A credit line with no sales location stops the whole distribution. The depot
					' is reported and an empty array is returned, so no partial set of lines is
					' produced.
					If lLocationID = 0 Then

						Dim clsDepot As New DBStructure.clsTMS_Depot
						Dim sDepotCode As String = ""
						Dim sDepotDesc As String = ""

						clsDepot.GetDetails(.DepotID, sDepotCode, sDepotDesc, , , , gtypConnection.chlHandler)

						gchlHandler.MLMsg_Handler("ConsignDistribution_1", MsgBoxStyle.Exclamation, sDepotCode & " - " & sDepotDesc)

						Return typDistributionDetail
					End If

					' A credit line with no GL account of its own is posted to the consignment's
					' sales account. Otherwise it goes to its own account as an extra charge.
					If lAccountID = 0 Then

						'No GLAccount was found 

						Dim lConsignmentSalesAccountID As Long = GetConsignmentSalesAccountID(.ConsignmentID)

						' The prefix keeps sales, extra charge, tax and debtor entries apart even
						' when they share an account and location. The key is read back at the end
						' by splitting on "." and taking parts 1 and 2.
						sKey = "SALES" & "." & lConsignmentSalesAccountID & "." & lLocationID

						' Credit lines are negated, so a credit reverses the sales posting. Lines
						' with the same account and location add into one entry: two lines of 100
						' and 50 give -150.
						dAmount = Val(dicDistributionDetail.Item(sKey)) + (.LineTotal * -1)

						dicDistributionDetail.Item(sKey) = dAmount
					Else
						sKey = "EXTRA_CHARGES" & "." & lAccountID & "." & lLocationID

						dAmount = Val(dicDistributionDetail.Item(sKey)) + (.LineTotal * -1)

						dicDistributionDetail.Item(sKey) = dAmount
					End If
				End With

			Next

			' Tax
			sKey = "TAX" & "." & lTaxGLAccountID & "." & lTaxGLLocationID

			' Tax is negated in the same way as the credit lines.
			dAmount = Val(dicDistributionDetail.Item(sKey)) + (typCreditNote.Tax * -1)

			dicDistributionDetail.Item(sKey) = dAmount

			' Trade Debtors
			sKey = "TRADE_DEBTORS" & "." & lTradeDebtorsGLAccountID & "." & lTradeDebtorsGLLocationID

			' Sum of Sub Totals + Tax
			dAmount = Val(dicDistributionDetail.Item(sKey)) + (typCreditNote.SubTotal + typCreditNote.Tax)

			dicDistributionDetail.Item(sKey) = dAmount

			If Not IsNothing(dicDistributionDetail) Then
				For Each sKey In dicDistributionDetail.Keys

					dAmount = Val(dicDistributionDetail.Item(sKey))


					' Part 0 is the prefix, part 1 the account ID and part 2 the location ID. IDs
					' are Long values, so they hold no "." that would shift the parts.
					lAccountID = Val(Split(sKey, ".")(1))
					lLocationID = Val(Split(sKey, ".")(2))

					' The array grows by one element per dictionary key, so there is one
					' distribution line per prefix, account and location.
					ReDim Preserve typDistributionDetail(typDistributionDetail.Length)

					typDistributionDetail(typDistributionDetail.Length - 1) = GetDistDetail(dAmount, typInvDetail.DateField1, typInvDetail.ID, lDocTypeID, lLocationID, lAccountID, lJournalHeaderID, lGLPeriodID, 0)

				Next
			End If

		Catch ex As Exception
			gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return typDistributionDetail

	End Function

	''' <summary>
	''' Returns the G/L AccountID for a Consignment based on the Sales Account matrix. This could be from Route Type or a Freight Type.
	''' </summary>
	''' <param name="lConsignmentID">cls_TMS_Consignment.ID</param>
	''' <returns>cls_GL_Account.ID</returns>
	''' <remarks>
	''' History
	''' 	09/1/2012	Created
	''' </remarks>
	Public Function GetConsignmentSalesAccountID(ByVal lConsignmentID As Long) As Long
		Dim lAccountID As Long = 0

		Try

			' The consolidated consignment account takes priority. If it is not in use or returns
			' 0, the route type, freight type or general sales account is used instead.
			If _bUseSalesAccForConsolCons = True AndAlso clsConsignment.GetConsignmentConsolidateFlag(lConsignmentID, gtypConnection) = True Then
				lAccountID = GetConsolidatedConsignSalesGLAccountID()
			End If

			If lAccountID = 0 Then
				If _bUseSalesAccountByRouteType = True Then
					lAccountID = GetSalesGLAccountByRouteTypeID(lConsignmentID)
				ElseIf _bUseSalesAccountByFreightType Then
					lAccountID = GetSalesGLAccountByFreightTypeID(lConsignmentID)
				Else
					'Get the Sales GL Account
					lAccountID = GetSalesGLAccountID()
				End If
			End If

			' There is no message here for the freight type path, because
			' GetSalesGLAccountByFreightTypeID already shows one naming the freight type.
			If lAccountID < 1 Then

				If _bUseSalesAccountByRouteType = True Then
					gchlHandler.MLMsg_Handler("ConsDistribution_1", MsgBoxStyle.Exclamation)
				ElseIf Not _bUseSalesAccountByFreightType Then
					gchlHandler.MLMsg_Handler("ConsDistribution_2", MsgBoxStyle.Exclamation)
				End If
			End If

		Catch ex As Exception
			gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return lAccountID

	End Function

#Region "Consignment Extra Charges"

	''' <summary>
	''' Adds an element to cls_FMS_DistributionDetail dictionary. 
	''' </summary>
	''' <param name="typConsignment">Contains Consignment details.</param>
	''' <param name="lGLLocationID">cls_GL_Location.ID.</param>
	''' <param name="lSalesGLAccountID">cls_GL_Account.ID.</param>
	''' <param name="dicDistributionDetail">key: "lAccountID. lLocationID" Value: dAmount</param>
	''' <remarks>Created 09/08/2011</remarks>
	Private Sub GetDistribution_ConsignmentExtraCharges(ByRef typConsignment As cls_TMS_Consignment, _
														ByVal lGLLocationID As Long, _
														ByVal lSalesGLAccountID As Long, _
														ByRef dicDistributionDetail As Dictionary(Of String, Decimal))

		Dim sKey As String
		Dim lAccountID As Long
		Dim dAmount As Decimal

		Try

			With typConsignment

				.ExtraChargeLines = clsConsignmentExtraCharge.GetConsignmentExtraCharges(typConsignment.ID)
				For i As Integer = 0 To .ExtraChargeLines.Length - 1

					lAccountID = .ExtraChargeLines(i).GLAccountID

					' Minimum invoice amount charges are left out of the distribution.
					If .ExtraChargeLines(i).ChargeID <> _lMinimumInvAmtID Then
						If lAccountID = 0 Then

							'No GLAccount was found 
							sKey = "SALES" & "." & lSalesGLAccountID & "." & lGLLocationID

							' A Dictionary throws when reading a key that does not exist, so the
							' key is added with zero first.
							If dicDistributionDetail.ContainsKey(sKey) = False Then
								dicDistributionDetail.Add(sKey, Decimal.Zero)
							End If

							' Extra charge totals are negated and accumulated per key, the same
							' way as the credit lines.
							dAmount = Decimal.Add(dicDistributionDetail(sKey), New Decimal((.ExtraChargeLines(i).Total * -1)))

							dicDistributionDetail(sKey) = dAmount

						Else
							sKey = "EXTRA_CHARGES" & "." & lAccountID & "." & lGLLocationID

							If dicDistributionDetail.ContainsKey(sKey) = False Then
								dicDistributionDetail.Add(sKey, Decimal.Zero)
							End If

							dAmount = Decimal.Add(dicDistributionDetail(sKey), New Decimal((.ExtraChargeLines(i).Total * -1)))

							dicDistributionDetail(sKey) = dAmount

						End If
					End If
				Next

			End With

		Catch ex As Exception
			gchlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Sub

#End Region

End Class
