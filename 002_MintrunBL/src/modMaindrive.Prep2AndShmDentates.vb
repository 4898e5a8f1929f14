Option Strict Off
Option Explicit On
Partial Module modMaindrive
	
	' Mintrunplus (Mintrun rel 3) to be renamed as our updated Mintrun
	' software on completion of Phase 3 (rel 5)
	' Modifications mainly have to do with sorbing surfaces, mineral surface
	' charge, adsorption and complexation.
	
	' August 1995 - Release 3 of Mintrunplus.
	
	' January 2000 - Subroutine "clinopt" modified for removal of major salts from
	' the solid phase.
	
	' December 2002 - modifications for WHAM6b compliance and bug fixes
	' described in the "WHAM/Model VI Bug Fixes" technical memorandum (2002)
	
	Public Sub activh2o()
		' Adjust 'a' component for activity of water; corrects ionic strength by
		' an amount depending on the total water activity
		
		' ++ modification for WHAM6b - assumes equilibrium species are not moles
		' per liter (molality is good enough and more directly comparable to
		' previous testing data)
		
		Dim s1, s2, s3, s4, s5, iw As Integer
		Dim sum As Double
		Dim Phi, Osmcoeff, zz As Double
		Dim Term As Double
		
		sum = 0#
		Dim s0 As Integer
		For s0 = 1 To Nnn
			' Index 2 is the component whose Gx this routine sets further down. Indices 1 and 2
			' add nothing to the solute sum.
			If (Idx(s0) <= 2) Then GoTo l10 'changed from While to For
			
			' ++ modification for Model VI
			If Idx(s0) >= 1601 And Idx(s0) <= 1699 Then GoTo l10
			If Idx(s0) >= 1701 And Idx(s0) <= 2299 Then GoTo l10
			If Idx(s0) >= GAU_Idclf And Idx(s0) <= GAU_Idcll Then GoTo l10
			' ++ end Model VI modification
			
			sum = sum + T(s0)
l10: 
		Next s0
		
		' substitution of molarity for molality, with a correction
		' for solute effects
		
		s2 = Nn(1) + Nn(2) + 1
		s3 = Nn(1) + Nn(2) + Nn(3)
		
		If s3 >= s2 Then
			For s2 = s2 To s3
				For s0 = 1 To Nnn
					If ((Idy(s2) = Idx(s0)) AndAlso (Idx(s0) > 2)) Then
						' ++ modification for Model VI
						If Idx(s0) >= 1090 And Idx(s0) <= 1091 Then GoTo l20
						If Idx(s0) >= 1200 And Idx(s0) <= 1699 Then GoTo l20
						If Idx(s0) >= 1701 And Idx(s0) <= 2299 Then GoTo l20
						If Idx(s0) >= GAU_Idclf And Idx(s0) <= GAU_Idcll Then GoTo l20
						' ++ end Model VI modification
						
						sum = sum + 10 ^ -(Gk(s2))
					End If
l20: 
				Next s0
			Next s2
			
			' incorporate solute effects
			If (Kkdav = 3) Then
				' first get coefficients
				SIT_param()
				s2 = Nn(1) + Nn(2)
				For s4 = 1 To Nnn
					' exclude gases, etc.
					If (Idx(s4) > 1400) And (Idx(s4) < 2299) Then GoTo l30
					If (Spcz(s4) > 0) Then
						For s5 = 1 To Nnn
							If (Spcz(s5) < 0) Then
								zz = zz + Sitparam(s4, s5) * T(s4) * T(s5)
							End If
						Next s5
					End If
l30: 
				Next s4
				Dim mstr, str As Double
				mstr = sum / 2
				str = System.Math.Sqrt(mstr)
				' sum must be positive here, because mstr sits in this denominator.
				Osmcoeff = Math.Log(10) * (Aa) / (mstr * 3.375)
				' Example: str = 1 gives 1 + 1.5 - 0.4 - 2 * 0.398 ≈ 1.304.
				Phi = 1 + 1.5 * str - 1 / (1 + 1.5 * str) - 2 * System.Math.Log(1 + 1.5 * str)
				Term = (1 / Math.Log(10)) * zz * mstr
				Osmcoeff = 1 - Osmcoeff * Phi + Term
				For s2 = 1 To Nnn
					If Idx(s2) = 2 Then
						s1 = s2
						Gx(s2) = -Osmcoeff * sum / 127.81364184
						X(s2) = 10 ^ Gx(s2)
					End If
				Next s2
			End If
		End If
		
		iadyy(2)
		iw = Iady
		
		If (Kkdav = 3) Then
			Gk(iw) = -Gx(s1)
		Else
			' The argument to Log10 must stay positive, which needs sum below about 58.8. Example:
			' sum = 1 gives -Log10(0.983) ≈ 0.00745.
			Gk(iw) = -Log10((1 - (0.017 * sum)))
		End If
	End Sub
	Public Sub dummycmp(ByRef mgk2() As Double)
		'     ++++++modifications, July 1995++++++
		' dummy component - Sigma and X1- components end up being opposite
		' in charge, which can mess up an inert electrolyte calculation.
		' This adds a zero concentration electrolyte (in the program, at
		' a very low concen to avoid zero divide scenarios, in the report
		' at zero concen for clarity), that has no actual reactions, so
		' it serves only as a balancer.
		
		Dim startex As Integer
		Dim endex, s0 As Integer
		
		'     ++++++modifications for surface sorption, Oct. 1994++++++++++++++
		startex = Nn(1) + 1
		endex = Nn(1) + Nn(2) + Nn(3) + Nn(4) + Nn(5) + Nn(6)
		' Only mgk2 and Gc are grown here. The other per-row arrays must already hold endex + 1
		' rows, and a and B must already hold column Nnn + 1.
		ReDim Preserve mgk2(endex + 1)
		ReDim Preserve Gc(endex + 1)
		' Rows shift up by one starting from the end, so each row is copied before it is
		' overwritten. As a post-test loop it also runs once when groups 2 to 6 are empty.
		Do
			Idy(endex + 1) = Idy(endex)
			For s0 = 1 To Nnn
				a(endex + 1, s0) = a(endex, s0)
				B(endex + 1, s0) = B(endex, s0)
			Next s0
			Dha(endex + 1) = Dha(endex)
			Dhb(endex + 1) = Dhb(endex)
			Spcz(endex + 1) = Spcz(endex)
			Dh(endex + 1) = Dh(endex)
			Namn(endex + 1) = Namn(endex)
			Gamma(endex + 1) = Gamma(endex)
			C(endex + 1) = C(endex)
			Gc(endex + 1) = Gc(endex)
			Gk(endex + 1) = Gk(endex)
			Gk_Orig(endex + 1) = Gk_Orig(endex)
			If SC_AdsorptionFiniteOption Then
				Gk_Orig2(endex + 1) = Gk_Orig2(endex)
			End If
			mgk2(endex + 1) = mgk2(endex)
			Alkfct(endex + 1) = Alkfct(endex)
			endex = endex - 1
		Loop While endex >= startex
		
		Nnn = Nnn + 1
		Idx(Nnn) = 1099
		Gx(Nnn) = -8
		' Gx, X and T must agree: log10(1E-8) = -8.
		X(Nnn) = 0.00000001
		T(Nnn) = 0.00000001
		
		' startex is the old Nn(1) + 1, so group 1 grows by one and the dummy row becomes its last
		' entry. The later groups moved up one, so their boundaries still line up.
		Nn(1) = startex
		Idy(startex) = Idx(Nnn)
		For s0 = 1 To Nnn
			a(startex, s0) = 0#
			B(startex, s0) = 0#
		Next
		' The dummy species is the new component alone with Gk = 0, so it adds no reaction.
		a(startex, Nnn) = 1#
		B(startex, Nnn) = 1#
		Dha(startex) = 0#
		Dhb(startex) = 0#
		Spcz(startex) = 0#
		Dh(startex) = 0#
		Namn(startex) = "Dummy"
		Gamma(startex) = 0#
		C(startex) = T(Nnn)
		Gc(startex) = Log10(C(startex))
		Gk(startex) = 0#
		Gk_Orig(startex) = 0#
		If SC_AdsorptionFiniteOption Then
			Gk_Orig2(startex) = 0#
		End If
		mgk2(startex) = 0#
		Alkfct(startex) = 0#
	End Sub
	
	Public Sub prep2()
		'     ++++++modifications for new params, Oct. 1994++++++++++++++
		'
		'     ++++++modifications for use of dummy component+++++++++++
		
		' ++++++modifications for Calcite/Aragonite solid, 1/7/97+++++++
		Dim x7 As Integer
		Dim conband(,) As Integer
		Dim s0, s5, s7, ssub2, s9, q, s10, sum2 As Integer
		Dim s1, s2, s3, s4, s8, nconex, y9 As Integer
		Dim again, chck As String
		
		'     ++++++modifications for mineral surfaces, Oct. 1994++++++++++++++
		'     put here since it wouldn't have worked if it were in Getdat -
		'     activity buffer isn't set yet.
		
		'---SWAP STUFF FOR DOUBLE LAYER OPTION
		If DL_Diffuse Then DL_origplaces()
		
		' ++ modification for Model VI
		' make calculations for titrations, concentration sweeps and
		' evaporation here (changed from "prep" subroutine)
		
		If (Nn(4)) Then
			' saving information to process all titrations
			
			s0 = Nn(1) + Nn(2) + Nn(3) + 1
			s5 = Nn(1) + Nn(2) + Nn(3) + Nn(4)
			If (Idom <> 5) Then
				ssub2 = Nn(4)
				For s7 = s0 To s5
					For s10 = 1 To Nnn
						T(s10) = T(s10) + B(s7, s10) * C(s7)
					Next s10
					C(s7) = 0
				Next s7
				' Move all titrant equilibria to the inert component list.
				Nn(4) = Nn(4) - ssub2
				Nn(5) = Nn(5) + ssub2
			Else
				For s7 = s0 To s5
					For s10 = 1 To Nnn
						T(s10) = T(s10) + B(s7, s10) * C(s7)
					Next s10
				Next s7
			End If
		End If
		
		' ++ determine titration values
		If (mMulgen = "Sweep - increment") Then
			' Example: mStartval = 10, mValinc = 2 and mNprob = 3 give 10, 8, 6, and with
			' mStartval2 = 1, mUvalue2 is 1, 3, 5. When mStartval2 = 0, mUvalue is 10, 12, 14.
			' mUvalue and mUvalue2 need at least mNprob entries.
			For s7 = 1 To mNprob
				If mStartval2 <> 0 Then
					mUvalue(s7) = mStartval - ((s7 - 1) * mValinc)
					mUvalue2(s7) = mStartval2 + ((s7 - 1) * mValinc)
				Else
					mUvalue(s7) = mStartval + ((s7 - 1) * mValinc)
				End If
			Next s7
		ElseIf (mMulgen = "Titration/mixing") Then
			mUvalue(1) = mStartval
		ElseIf (mMulgen = "Sweep - no increment") Or (mMulgen = "Evaporation") Then
			' The values read from minin.vda into mSweepva. The mMulgen strings must match these
			' labels exactly.
			For s7 = 1 To mNprob
				mUvalue(s7) = mSweepva(s7)
			Next s7
		End If
		
		Titrate(s7, s10, 0) ' append Titrate values to *.tit file
		
		' ++++++modifications for Dzombak-Morel sorption model, 8/97++++++++++++++
		'Begin processing for adsorption on surfaces or along edges
		'----- should only execute if adsorption on edges included -----
		'changed for single-surface option
		If Nn(3) = 0 Then Exit Sub
		
		' first go thru and make sure all complexes are present - need
		' each complex (row) that contains a surface ID
		Dim ss As Integer
		Dim knt As Integer
		Dim y7(60) As Integer
		Dim x6 As Integer
		
		s0 = Nn(1) + Nn(2) + 1
		s5 = Nn(1) + Nn(2) + Nn(3)
		knt = 0
		' Each group-3 row may have at most 12 nonzero coefficients, and group 3 may hold at most
		' 60 rows, which is the size of y7.
		ReDim conband(s5 - s0 + 1, 12)
		' determine if sorbing complexes are limited to one surface only
		For s3 = s0 To s5
			knt = knt + 1
			y7(knt) = 0
			For s10 = 1 To Nnn
				If (System.Math.Abs(a(s3, s10)) > R0min) Then
					y7(knt) = y7(knt) + 1
					ss = y7(knt)
					conband(knt, ss) = Idx(s10)
				End If
			Next s10
		Next s3
		
		' screen sorbing complexes that are limited to a single surface.
		x6 = knt
		s10 = 0
		' A row with a single nonzero component seeds Idxopen with that component. Setting y7 to 0
		' marks the row as settled.
		For s0 = 1 To x6
			If y7(s0) = 1 Then
				s10 = s10 + 1
				Idxopen(s10) = conband(s0, 1)
				y7(s0) = 0
			End If
		Next s0
		Nopen = s10
		
		If Nopen = 0 Then GoTo nbr1
		
		' then go thru and find sorbing complexes that contain only incompletely
		' contained elements - insert into Idxopen.  Do this iteratively since the
		' addition of a new element to Idxopen might allow even more complexes to
		' be completely described
20:     chck = "n"
		For s0 = 1 To x6
			If Not (y7(s0) = 0) Then
				y9 = y7(s0)
				x7 = 0
				' find total number of indx nums in this complex.
				For s10 = 1 To y9
					again = "n"
					' compare each indx num with elements in the Idxopen array.
					' if there is no match, ie an incompletely described
					' complex, record the indx num and jump to the next
					' complex.
					For ss = 1 To Nopen
						If (conband(s0, s10) = Idxopen(ss)) Then again = "y"
					Next ss
					If again = "n" Then
						x7 = x7 + 1
						s9 = conband(s0, s10)
					End If
				Next s10
				
				' if only one element in the sorbing complex is OUT of Idxopen,
				' add the element to Idxopen and start the chk over.
				If x7 = 1 Then
					Nopen = Nopen + 1
					Idxopen(Nopen) = s9
					chck = "y"
					y7(s0) = 0
				End If
			End If
		Next s0
		' Each added element settles one row, so the loop ends after at most x6 passes.
		If chck = "y" Then GoTo 20
		
nbr1: 
		' screen conband for sorbing complexes that only contain components that are
		'in the Idxopen list...
30:     If Not (Nn(5) = 0 Or Nopen = 0) Then
			' Only group-5 rows are screened. A row whose every nonzero component is in Idxopen
			' gets excluded.
			s1 = Nn(1) + Nn(2) + Nn(3) + Nn(4) + 1
			s2 = Nn(1) + Nn(2) + Nn(3) + Nn(4) + Nn(5)
			For s3 = s1 To s2
				
				sum2 = 0
				q = 0
				
				For s10 = 1 To Nnn
					If (System.Math.Abs(a(s3, s10)) > R0min) Then
						sum2 = sum2 + 1
						For ss = 1 To Nopen
							If (Idx(s10) = Idxopen(ss)) Then
								q = q + 1
							End If
						Next ss
					End If
				Next s10
				' if every element of the sorbing complex is in Idxopen,
				' exclude the complex and go back for a status update on Idxopen.
				If (q = sum2) Then
					Iflag = 2
					Nexclude = Nexclude + 1
					Newexcl(Nexclude) = Namn(s3)
					Iexcode(Nexclude) = Iflag
					Call exclude(s3, 0)
					' exclude swapped another row into s3 and shrank group 5, so the scan restarts
					' from the top instead of continuing with stale bounds.
					GoTo 30
				End If
			Next s3
		End If
		
		' Also must exclude other completely sorbing complexes that form in the
		' complexation mode and thereby cause
		' that surface complex to exist in the aq phase, even though its
		' components might not exist in another place.  This is usually a result
		' of neg Gk value.
		
		' ++++++modifications for Model VI
		s1 = Nn(1) + Nn(2) + 1
		s2 = Nn(1) + Nn(2) + Nn(3)
		s8 = Nn(1) + Nn(2) + Nn(3) + Nn(4) + 1
		s4 = Nn(1) + Nn(2) + Nn(3) + Nn(4) + Nn(5)
		For s3 = s1 To s2
			nconex = 0
			s9 = s8
40:         again = "y"
			For s10 = 1 To Nnn
				' Rows match when the same components are nonzero in both. The coefficient values
				' are not compared, and only exact zero counts as absent on the group-3 side.
				If ((System.Math.Abs(a(s3, s10)) > 0 And System.Math.Abs(a(s9, s10)) <= R0min) Or (System.Math.Abs(a(s3, s10)) <= R0min And System.Math.Abs(a(s9, s10)) > 0)) Then
					again = "n"
				End If
			Next s10
			
			' When group 5 is empty, s9 starts past s4, and this keeps a match from excluding a
			' row outside group 5.
			If again = "y" And s9 > s4 Then again = "n"
			
			If (again = "y") Then
				nconex = nconex + 1
				mIconflct(nconex) = s3
				Iflag = 1
				Nexclude = Nexclude + 1
				Newexcl(Nexclude) = Namn(s9)
				Iexcode(Nexclude) = Iflag
				Call exclude(s9, nconex)
				s4 = s4 - 1 ' since one more element deleted due to exclude
				' exclude moved the last group-5 row into position s9, so s9 is tested again
				' rather than advanced.
				If s9 <= s4 Then GoTo 40
			End If
			
			s9 = s9 + 1
			If (s9 <= s4) Then GoTo 40
		Next s3
		
		Erase conband
	End Sub
	
	''' <summary>
	''' Moves row iii to the end of group 5 and then shifts the group 5/6 boundary down one, so the
	''' row becomes the first of group 6. iii must lie in group 5, and after the call position iii
	''' holds the former last row.
	''' </summary>
	Public Sub exclude(ByRef iii As Integer, ByRef nconex As Integer)
		'     ++++++modifications for ex. kinetics, Oct. 1994++++++++++++++
		
		Dim inew As Integer
		inew = Nn(1) + Nn(2) + Nn(3) + Nn(4) + Nn(5)
		
		' Switch places with a later excluded variable of the same class if necessary:
		If (iii <> inew) Then Call exrow(iii, inew)
		
		Nn(5) = Nn(5) - 1
		Nn(6) = Nn(6) + 1
		Action = "excluded"
	End Sub
	
	Public Sub DL_origplaces()
		'DOUBLE LAYER MODIFICATIONS
		
		'IF the Double Layer Diffusion option is selected, then this sub
		'determines where the SC(x) complex was originally located in the beginning of
		'the RainP/MINTRUN/MINEQL run
		'This is necessary in preventing an error when the SC(x) location changes during
		'extension of calculations, order extension tasks, or titrations
		'ie (if Q++ is originally located in the a(SC(u)DL) position and then gets
		'moved to the i th position in the array, the we need to remember where it was
		' originally located so that we can later switch things around before calculations
		'for the final report)
		Dim namestr2 As String
		Dim Nosearch As Integer
		
Again: 
		Dim xx As Integer
		Dim yy As Integer
		Dim lastrow As Integer
		Nosearch = Nn(1) + Nn(2)
		ReDim DL_Origplace(Nosearch)
		For xx = 1 To Nosearch
			' --- IF STRING SC(x) THEN
			If (Right(Namn(xx), 1) = "D" Or Right(Namn(xx), 4) = "D(s)") Then
				'     ++++++modifications for mineral surfaces, 9-11-95++++++++++++++
				'     Next section extracts the s_ substring and appends it to the X position
				'     to form the SC(x) string
				
				' extract the s_ substring from the SC(x) string
				namestr2 = Right(Namn(xx), Len(Namn(xx)) - 3)
				' The first 3 characters are dropped, and then the "D" or "D(s)" suffix, so
				' "ABCxyzD" gives "xyz". Names ending in D need at least 4 characters and names
				' ending in D(s) need at least 7, or the Right or Left calls fail.
				If (Right(Namn(xx), 1) = "D") Then
					namestr2 = Left(namestr2, Len(namestr2) - 1)
				Else
					namestr2 = Left(namestr2, Len(namestr2) - 4)
				End If
				
				' search the database for this SC(x) complex
				For yy = 1 To Nosearch
					' When several rows carry the name, the last match is recorded. 0 means no
					' match was found.
					If ((yy <> xx) And (namestr2 = Namn(yy))) Then DL_Origplace(xx) = yy
				Next yy
			End If
			
		Next xx
		
		' check for any SC(x) complex that was not added
		' if it can't be found in the database, then we now exclude it!
		For xx = 1 To Nosearch
			If (Right(Namn(xx), 1) = "D") Or (Right(Namn(xx), 4) = "D(s)") Then
				If DL_Origplace(xx) = 0 Then
					Nexclude = Nexclude + 1
					Newexcl(Nexclude) = Namn(xx)
					Iexcode(Nexclude) = 1
					lastrow = Nn(1) + Nn(2)
					yy = lastrow
					' The row is swapped to the end of group 2, then handed on to the end of
					' groups 3, 4 and 5. Once Nn(2) drops, each group's former last row is its new
					' first row, and the excluded row lands first in group 6.
					Call exrow(xx, lastrow)
					If (Nn(3) > 0) Then
						lastrow = Nn(1) + Nn(2) + Nn(3)
						Call exrow(yy, lastrow)
					End If
					If (Nn(4) > 0) Then
						yy = lastrow
						lastrow = (Nn(1) + Nn(2) + Nn(3) + Nn(4))
						Call exrow(yy, lastrow)
					End If
					If (Nn(5) > 0) Then
						yy = lastrow
						lastrow = (Nn(1) + Nn(2) + Nn(3) + Nn(4) + Nn(5))
						Call exrow(yy, lastrow)
					End If
					Nn(2) = Nn(2) - 1
					Nn(6) = Nn(6) + 1
					' Nosearch and row positions changed, so the whole scan starts again and
					' DL_Origplace is rebuilt.
					GoTo Again
				End If
			End If
		Next xx
		
	End Sub
	
	Public Sub SHM_Monodentate(ByRef gkt As Double, ByRef i As Integer, ByRef idyt As Integer, ByRef nosetsi As Integer, ByRef r10 As Integer, ByRef inc4 As Integer, ByRef r100 As Integer, ByRef idt() As Integer)
		
		Dim s4 As Integer
		Dim idyb As Integer
		Dim f1, f2, f3 As Single
		Dim conint1, conint2, conint3 As Single
		Dim s2 As Integer
		Dim s5 As Integer
		
		s5 = Nn(1) + Nn(2) + Nn(3) + Nn(4) + Nn(5) + Nn(6)
		' First, set up initial charge numbers for all complexes.
		'Save gk with no inclusion of multiple types (multiple sites of mineral or a particular charge type (1701 reps all) sites, etc.
		' This is the value that matters for calculations...
		
		If (inc4 = 1701) Or (inc4 = 1801) Or (inc4 = 1901) Or (inc4 = 2001) Or (inc4 = 2101) Or (inc4 = 2201) Then
			'             y/n kinetics with/without agent. s_WOR, add 1 to the wor, and define the inc4 as 1+wor value so that don't break.
			idt(1) = inc4 + 79 + r10
			' Example: r10 = 1 gives idt(1) = inc4 + 80, adds 800000 to Idy, and leaves siteno 0,
			' so Gk = gkt.
			Idy(i) = idyt + ((79 + r10) * 10000)
			Gk(i) = gkt
			siteno = r10 - 1
			Gk(i) = Gk(i) + (mLk2 * siteno)
			'         Move onto next unknown.
		Else
			'         Don't really care if enviro or type of mineral (kinetics yay/nay
			'         and if with/without agent).
			idyb = (Int((idyt - 17000000) / 1000000)) * 100 'this represents sites from 1 to 10
			'         in idx the 17000000 needs to be a 17 to the xxx power where
			'         xxx is dictated by channel for the mineral.
			' setup for multisites of one type
			' initialize position parameters
			'There are three sites, so the unknown breaks down into three groups.
			
			'***************************REPLACING REPEATING LOGIC TO SPEED UP PROCESS**************************
			' see if the basic (ie independent) site typing for modern Mintrun
			' mineral surface database is being used
			If (idt(2) <> 330) Then
				' old/previous nosetsi that was used in the old version of Mintrun
				f1 = mMonos(nosetsi) + 0.5
				f2 = 2 * mMonos(nosetsi) + 0.5
				f3 = 3 * mMonos(nosetsi) + 0.5
			End If
			
			' add multiple sites option:
			conint1 = inc4 + 0.5
			' The +0.5 on these Single bounds makes "r10 < bound" accept r10 up to the integer
			' itself. With inc4 = 3, r10 = 1 to 3, 4 to 6 and 7 to 9 each give r100 = 1 to 3.
			conint2 = (inc4 * 2) + 0.5
			conint3 = (inc4 * 3) + 0.5
			' force the independent types per the new typing approach
			If (((idt(2) = 330) And (r10 < conint1)) Or (Not (idt(2) = 330) And (r10 < f1))) Then
				r100 = r10
			ElseIf ((idt(2) = 330) And (r10 < conint2)) Then
				r100 = r10 - inc4
			ElseIf ((idt(2) = 330) And (r10 < conint3)) Then
				r100 = r10 - conint2 + 0.5
			ElseIf ((idt(2) = 330) And (r10 < (conint2 * 2) + 0.5)) Then
				r100 = r10 - conint3 + 0.5
			ElseIf (r10 < f2) Then
				r100 = r10 - mMonos(nosetsi)
			ElseIf (r10 < f3) Then
				r100 = r10 - (2 * mMonos(nosetsi))
			Else
				r100 = r10 - (3 * mMonos(nosetsi))
			End If
			'***************************REPLACING REPEATING LOGIC TO SPEED UP PROCESS**************************
			
			If (idt(2) = 330) Then
				s4 = r100
			Else
				s4 = mMonsite(nosetsi, r100)
			End If
			
			'***************************REPLACING REPEATING LOGIC TO SPEED UP PROCESS**************************
			If (((idt(2) = 330) And (r10 < conint1)) Or (Not (idt(2) = 330) And (r10 < f1))) Then
				idt(1) = 1710 + (idyb + s4) ' old way...
				siteno = 0
			ElseIf (((idt(2) = 330) And (r10 < conint2)) Or (Not (idt(2) = 330) And (r10 < f2))) Then
				idt(1) = 1730 + idyb + s4
				siteno = 1
			ElseIf (((idt(2) = 330) And (r10 < conint3)) Or (Not (idt(2) = 330) And (r10 < f3))) Then
				idt(1) = 1750 + idyb + s4
				siteno = 2
			Else
				idt(1) = 1770 + idyb + s4
				siteno = 3
			End If
			'***************************REPLACING REPEATING LOGIC TO SPEED UP PROCESS**************************
			
			' issue at rel 4.1.4
			s2 = idt(1) - idyb - 1702
			' idt(1) - idyb - 1702 equals 8 + s4 in band 1, 28 + s4 in band 2, 48 + s4 in band 3
			' and 68 + s4 in band 4. With idyt = 18023301 and s4 = 2 in band 1, Idy = 18023301 +
			' 100000 = 18123301.
			Idy(i) = idyt + (s2 * 10000)
Again: 
			Dim ss As Integer
			' Each bump restarts the scan, so Idy(i) ends unequal to every row from 1 to s5. Row i
			' itself must lie outside that range for the scan to finish.
			For ss = 1 To s5
				If (Idy(ss) = Idy(i)) Then
					Idy(i) = Idy(i) + 1
					GoTo Again
				End If
			Next ss
			
			' s4 is the current site number taken from the monsite array
			If (idyt = 17023301) Then
				' Six fixed idyt values take Gk from mLogkfa columns 6 to 11 by r100. Any other
				' Idy(i) between 17000000 and 23000000 gets gkt plus the site term, and anything
				' else keeps its current Gk.
				Gk(i) = mLogkfa(r100, 6) ' old way with tible and new way with array
			ElseIf (idyt = 18023301) Then 'FeOH2
				Gk(i) = mLogkfa(r100, 7) ' old way with tible and new way with array
			ElseIf (idyt = 19023301) Then 'FeOH3
				Gk(i) = mLogkfa(r100, 8) ' old way with tible and new way with array
			ElseIf (idyt = 20023301) Then 'FeOH4_, HFO corrected for between site imbalnce.
				Gk(i) = mLogkfa(r100, 9)
			ElseIf (idyt = 21023301) Then 'FeOH5
				Gk(i) = mLogkfa(r100, 10)
			ElseIf (idyt = 22023301) Then 'FeOH6
				Gk(i) = mLogkfa(r100, 11)
			ElseIf ((Idy(i) > 17000000) And (Idy(i) < 23000000)) Then
				Gk(i) = gkt
				Gk(i) = Gk(i) + (mLk2 * siteno) 'Add site energy value.
			End If
		End If
	End Sub
	Public Sub SHM_Bidentate(ByRef gkt As Double, ByRef i As Integer, ByRef idyt As Integer, ByRef incmp As Integer, ByRef nosetsi As Integer, ByRef r10 As Integer, ByRef r100 As Integer, ByRef at() As Single, ByRef idt() As Integer, ByRef hstoich As Integer, ByRef inc4 As Integer)
		
		Dim cationic As Boolean
		Dim idyb, s5, s4, s3, s1, s2, s6 As Integer
		
		
		'     subroutine used by both SCS and TLM.
		'From preparations in Getdat, knows if pith just one, if monodentate, bidentate,
		'tridentate, etc.
		' First, set up initial charge numbers for all complexes except
		' for cationic mono-dentate sorption
		Dim s7 As Integer = Nn(1) + Nn(2) + Nn(3) + Nn(4) + Nn(5) + Nn(6)
		
		If (inc4 = 1701) Or (inc4 = 1801) Or (inc4 = 1901) Or (inc4 = 2001) Or (inc4 = 2101) Or (inc4 = 2201) Then
			'     THIS BREAKS DOWN IF X_CAT is used in a double layer calculation.
			idt(1) = inc4 + 79 + r10
			Idy(i) = idyt + ((79 + r10) * 10000)
			Gk(i) = gkt
			siteno = r10 - 1
			Gk(i) = Gk(i) + ((2) * mLk2 * siteno)
			' In this branch the hstoich = 4 term adds to the 2 * mLk2 * siteno above, for 6 *
			' mLk2 * siteno in all. With mLk2 = 0.5 and siteno = 2 that is 2 + 4 = 6. Further
			' down, hstoich = 4 replaces the 2 * mLk2 * siteno value with 4 * mLk2 * siteno
			' instead.
			If (hstoich = 4) Then
				'         DOUBLE THE ABOVE-CALCULATED VALUE IN COMPLEXATION MODE TO ACCOUNT FOR TWICE
				'         SURFACE SITE DENSITY
				Gk(i) = Gk(i) + ((4) * mLk2 * siteno)
			End If
			' move onto next unknown.
			Return
		End If
		
		If (Right(Namn(i), 5) = "(cat)") Then cationic = True
		
		' Example: idyt = 18023301 gives Int(1.023301) * 100 = 100.
		idyb = (Int((idyt - 17000000) / 1000000)) * 100 'this represents sites from 1 to 10
		
		' If the surface group is encountered in the input file for
		' this model run for the first time
		If (r10 = 1) Then
			incmp = incmp + 1
			' Entries 2 to incmp - 1 move up one slot, and slots 1 and 2 are rewritten below. at
			' and idt need room for the new incmp.
			For s5 = incmp To 3 Step -1 '4 when three-site X is moved...
				at(s5) = at(s5 - 1)
				idt(s5) = idt(s5 - 1)
			Next s5
		End If
		
		' If this is an ion pair species or complexed sorbtion species,
		' then load the next couple of lines into the proper arrays.
		If (hstoich = 2) Then
			at(1) = 1
			at(2) = 1
		ElseIf (hstoich = 4) Then
			at(1) = 2
			at(2) = 2
		End If
		
		' separated cationic sorbtion species from the others since
		' we don't want to consider intracomplex repulsions in the
		' MoL energy for this case. - a subsite is an independent binding type. See
		' if there is an intracomplex repulsion willing subsite or site for a given
		' ligand type.
		
		' For this case, we assume a specific number of
		' binding sites for a given type.  Multiply this # of sites for a given
		' type of ligand by each possible combination of ligands to check
		' over a series of idt's at a given point in time.  This allows us
		' to track seperately monodentate ligands with each component
		' bonding more than just one site. For a given ligand, there is more
		' than one combination of sites involving repulsion, hence, we must divide
		' the total sites up into subsets of individual combinations of sites
		' that will repulse a given companion species.
		
		If Not (cationic) Then
			s6 = mBinos(nosetsi)
		Else
			' For names ending "(cat)", the six r100 cases below are the six pairs taken from
			' offsets 5 to 8, which is why s6 is fixed at 6.
			s6 = 6
		End If
		s2 = s6 + 1
		s3 = (2 * s6) + 1
		s4 = (3 * s6) + 1
		If (r10 < s2) Then
			r100 = r10
		ElseIf (r10 < s3) Then
			r100 = r10 - s6
		ElseIf (r10 < s4) Then
			r100 = r10 - (2 * s6)
		Else
			r100 = r10 - (3 * s6)
		End If
		
		' When a new surface type is encountered in setting up the idt array...
		If (r10 = 1) Then
			idtu = 1710 + idyb
			siteno = 0
		ElseIf (r10 = (s6 + 1)) Then
			idtu = 1730 + idyb
			siteno = 1
		ElseIf (r10 = ((2 * s6) + 1)) Then
			idtu = 1750 + idyb
			siteno = 2
		ElseIf (r10 = ((3 * s6) + 1)) Then
			idtu = 1770 + idyb
			siteno = 3
		End If
		
		' If a proton or metal bonds with two sites of a given ligand type,
		' and if a main group is being studied,
		' we must denote the bonding interactions.
		If Not (cationic) Then
			idt(1) = idtu + mBidsite1(nosetsi, r100)
			idt(2) = idtu + mBidsite2(nosetsi, r100)
		ElseIf (r100 = 1) Then
			idt(1) = idtu + 5
			idt(2) = idtu + 8
		ElseIf (r100 = 2) Then
			idt(1) = idtu + 6
			idt(2) = idtu + 7
		ElseIf (r100 = 3) Then
			idt(1) = idtu + 5
			idt(2) = idtu + 7
		ElseIf (r100 = 4) Then
			idt(1) = idtu + 6
			idt(2) = idtu + 8
		ElseIf (r100 = 5) Then
			idt(1) = idtu + 5
			idt(2) = idtu + 6
		ElseIf (r100 = 6) Then
			idt(1) = idtu + 7
			idt(2) = idtu + 8
		End If
		
		s1 = (idt(1) - (1702 + idyb)) * 10000
		Idy(i) = idyt + s1 + 1
		
Again: 
		Dim ss4 As Integer
		For ss4 = 1 To s7
			If (Idy(ss4) = Idy(i)) Then
				Idy(i) = Idy(i) + 1
				GoTo Again
			End If
		Next ss4
		
		' Example: idyt = 18023301 with idt(1) = 1813 gives Idy = 18023301 + 110000 + 1 =
		' 18133302.
		Gk(i) = gkt + (siteno * 2 * mLk2)
		' since sorption involving a bidentate binding monodentate ligand involves
		' the displacement of 2 h+, change the sum to reflect the total energy of
		' the reaction.
		If (hstoich = 4) Then
			Gk(i) = gkt + (siteno * 4 * mLk2)
		End If
	End Sub
	
	Public Sub SHM_Tridentate(ByRef gkt As Double, ByRef i As Integer, ByRef idyt As Integer, ByRef incmp As Integer, ByRef nosetsi As Integer, ByRef r10 As Integer, ByRef r100 As Integer, ByRef at() As Single, ByRef idt() As Integer)
		
		Dim idyb, s7, s2 As Integer
		
		'Actual numbers for idx can be derived from idyt by dividing
		'idyt - 17000000 by 1000000.
		' First, set up initial charge numbers for all complexes.
		Dim s8 As Integer = Nn(1) + Nn(2) + Nn(3) + Nn(4) + Nn(5) + Nn(6)
		
		idyb = (Int((idyt - 17000000) / 1000000)) * 100 'this represents sites from 1 to 10
		
		' if the surface group is encountered fro the first time in the loop.
		If (r10 = 1) Then
			incmp = incmp + 2
			' Entries shift up two slots, and slots 1 to 3 are rewritten below. at and idt need
			' room for incmp + 2.
			For s7 = incmp To 4 Step -1
				at(s7) = at(s7 - 2)
				idt(s7) = idt(s7 - 2)
			Next s7
		End If
		' Then add a trident.
		at(1) = 1
		at(2) = 1
		at(3) = 1
		
		' Check if that trident isn't it.  Add it if it is.
		' find number of (sub)sites per site
		Dim s10 As Integer = mTrinos(nosetsi) + 1
		Dim s11 As Integer = (2 * mTrinos(nosetsi)) + 1
		Dim s12 As Integer = (3 * mTrinos(nosetsi)) + 1
		If (r10 < s10) Then
			r100 = r10
		ElseIf (r10 < s11) Then
			r100 = r10 - mTrinos(nosetsi)
		ElseIf (r10 < s12) Then
			r100 = r10 - (2 * mTrinos(nosetsi))
		Else
			r100 = r10 - (3 * mTrinos(nosetsi))
		End If
		
		If (r10 = 1) Then
			idtu = 1710 + idyb
			siteno = 0
		ElseIf (r10 = (mTrinos(nosetsi) + 1)) Then
			idtu = 1730 + idyb
			siteno = 1
		ElseIf (r10 = ((2 * mTrinos(nosetsi)) + 1)) Then
			idtu = 1750 + idyb
			siteno = 2
		ElseIf (r10 = ((3 * mTrinos(nosetsi)) + 1)) Then
			idtu = 1770 + idyb
			siteno = 3
		End If
		
		' If a proton or metal bonds with two sites of a given ligand type,
		' and if a main group is being studied,
		' we must denote the bonding interactions.
		idt(1) = idtu + mTrisite1(nosetsi, r100)
		idt(2) = idtu + mTrisite2(nosetsi, r100)
		idt(3) = idtu + mTrisite3(nosetsi, r100)
		
		s2 = (idt(1) - (1702 + idyb)) * 10000
		Idy(i) = idyt + s2 + 1
Again: 
		Dim ss As Integer
		For ss = 1 To s8
			If (Idy(ss) = Idy(i)) Then
				Idy(i) = Idy(i) + 1
				GoTo Again
			End If
		Next ss
		Gk(i) = gkt + (siteno * 3 * mLk2)
	End Sub
End Module
