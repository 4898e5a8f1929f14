' Holds the program's shared state as public module fields: flags, counters, file paths,
' constants, and the species and component arrays that routines such as those in modGaussDOM read
' and write directly. Species rows (up to 4000) index Idy, Gamma, Spcz and C, while component
' columns (up to 120) index Idx and T and the second dimension of a. Any routine can change any
' field, so the order of calls decides what each one holds. With Option Strict Off, Double results
' go into Single fields such as GAU_Domr without explicit conversion.
Option Strict Off
Option Explicit On

Module modGlodek

    Public Beenhere As Boolean
    Public Concval As Double
    Public Cnv_fact As Single
    Public Fions As Single
    Public Countess As Integer
    Public Econv As Double
    Public Ermsg As String
    Public Icoralk As Integer
    ''' <summary>
    ''' Idom = 2, together with a zero mPocmg in GAU_ReadParam, switches GAU_Domchrg to VARIABLE.
    ''' </summary>
    Public Idom As Integer
    Public Iparm As Integer
    Public Iprint As Integer
    Public Isopt As Integer
    Public Itreport As Integer
    Public Kkdav As Integer
    Public Kkthr As Integer
    Public Detout As Integer
    Public Maxsatval As Single
    Public Minsatval As Single
    Public DaviesB As Single
    Public LastCO2pressure As Double
    Public Volpresent As Double
    Public BLMoption As Boolean
    Public Chargeoption As Boolean
    Public Chargeoptimized As Boolean
    Public D2exist As Boolean
    Public Dontprintspecies As Boolean
    Public SkipChargeopt As Boolean
    Public Transportoption As Boolean
    Public Vmt60 As Boolean
    Public Vmt70 As Boolean
    Public Vmt71 As Boolean
    Public Vmt72 As Boolean
    Public Vmt73 As Boolean
    ''' <summary>
    ''' Aa scales the squared Spcz in GAU_clmact's Davies term.
    ''' </summary>
    Public Aa As Double
    Public Anionsum As Double
    Public Bb As Double
    Public Cationsum As Double
    Public Diff As Double
    ''' <summary>
    ''' GAU_clmact takes Math.Sqrt(Xmu), so a negative Xmu would make Gamma NaN.
    ''' </summary>
    Public Xmu As Double
    Public Fix_mthd As Integer
    Public Gascount As Integer
    ''' <summary>
    ''' Callers read these right after iadxx and iadyy set them, and copy them to locals before the
    ''' next lookup overwrites them. In modGaussDOM a zero Iadx makes the record or group be
    ''' skipped.
    ''' </summary>
    Public Iadx As Integer
    Public Iady As Integer
    Public Ierr As Integer
    Public Iflag As Integer
    Public Imin As Integer
    Public Iprob As Integer
    Public Iso_elcount As Integer
    Public Iter As Integer
    Public Itmax As Integer
    Public K1 As Integer
    Public Kount As Integer
    Public Netgain As Integer
    Public Nexclude As Integer
    ''' <summary>
    ''' Highest column GAU_composit scans in B and Idx; it must not exceed the 120 columns of Idx.
    ''' </summary>
    Public Nnn As Integer
    Public Nopen As Integer
    Public Nxf As Integer
    Public Transprob As Integer
    Public Tttorigflag As Integer
    Public Iso_LSrat As Single
    Public Noncrb As Single
    Public Systempe As Single
    Public Systemph As Single
    Public Tempk As Single
    Public Tis As Single
    Public Vh As Single
    Public Action As String
    Public Alkoptin As String
    Public BLM_FQoption As String
    Public Converged As String
    Public Driv As String
    Public Driv2 As String
    Public Fxdpe As String
    Public Fxdph As String
    Public Isooption As String
    Public Isomodeltype As String
    Public Iso_Nunit As String
    Public Isodatabase As String
    Public Lastime As String
    ''' <summary>
    ''' File name that GAU_Input opens as file number 14, so that number must be free when it runs.
    ''' </summary>
    Public Odabase As String
    Public Rundirectory As String
    Public Rundirectory2 As String
    Public Sdabase As String
    Public Sentfromprocedure As String
    Public State As String

    ''' <summary>
    ''' A Double at or below this size counts as zero in the guards. GAU_composit, for one, skips
    ''' a term whose scaled product has fallen below it.
    ''' </summary>
    Public Const D0min As Double = 1.0E-310
    Public Const Eps As Single = 0.0001F
    ''' <summary>
    ''' Nxdim and Nydim equal the fixed column and row bounds of a, C, Gamma, T and Idx below.
    ''' </summary>
    Public Const Nxdim As Integer = 120
    Public Const Nydim As Integer = 4000
    Public Const R As Single = 0.00198719F
    ''' <summary>
    ''' GAU_composit divides only by a C above this value and uses a zero term otherwise.
    ''' </summary>
    Public Const R0min As Single = 1.0E-39F
    Public Const Rj As Single = 8.314F
    Public Const Vhc As Single = 2.302585F

    ''' <summary>
    ''' B, Gc and Z, like the other arrays here declared without bounds, stay Nothing until sized
    ''' with ReDim. GAU_Input writes B, and GAU_composit reads Gc and adds into Z.
    ''' </summary>
    Public B(,) As Single
    Public Gc() As Double
    Public Gk_Orig2() As Double
    Public Gk1() As Double
    Public Z(,) As Double
    Public Imax() As Integer
    Public Imaxdiss() As Integer
    Public Ipta(,) As Integer
    Public Iptadiss(,) As Integer
    Public Iso_id1() As Integer
    Public Iso_id2() As Integer
    Public Iso_ncomp() As Integer
    Public Iso_adsconc() As Double
    Public Jmax() As Integer
    Public Jmaxdiss() As Integer
    Public Jpta(,) As Integer
    Public Jptadiss(,) As Integer
    Public Iso_Expm() As Single
    Public Iso_logk() As Single
    Public Sitparam(,) As Single
    Public Sweepvalue() As Double

    Public SC_AdsorptionFiniteOption As Boolean
    Public SC_FhHioption As Boolean
    Public SC_Numads As Integer
    Public SC_Surf2 As Integer
    Public SC_Ee As Double
    Public SC_Eep As Double
    Public SC_Ere0 As Single
    Public Const SC_E0 As Single = 8.876E-09F
    Public Const SC_Fcc As Single = 96487.0F

    Public DL_Counteracc As Integer
    Public DL_Diffuse As Boolean
    Public DL_PermanentSurf As Boolean
    Public DL_PermanentInt As Boolean
    Public DL_Origplace() As Integer
    Public DL_Diffuseplace() As Integer
    Public DL_Diffuseplace2() As Integer

    Public GAU_Gclig As Double
    ''' <summary>
    ''' Built by GAU_domprep in VARIABLE mode and read by GAU_cligz.
    ''' </summary>
    Public GAU_Domr As Single
    ''' <summary>
    ''' Holds "FIXED" or "VARIABLE" as set by GAU_ReadParam, and the tests compare the exact
    ''' uppercase text.
    ''' </summary>
    Public GAU_Domchrg As String
    ''' <summary>
    ''' Group m uses id GAU_Idclf + m - 1. GAU_Input and GAU_composit also map ids to groups with
    ''' the literals 144..149, so changing these constants alone would not move those mappings.
    ''' </summary>
    Public Const GAU_Idclf As Integer = 144
    Public Const GAU_Idcll As Integer = 149

    Public SHM_Beta As Single
    Public SHM_Csolid As Single
    Public SHM_DissFArat As Double
    Public SHM_DOCcalc As Double
    Public SHM_Faconc As Single
    Public SHM_FAmode As String
    Public SHM_GammaV As Single
    Public SHM_Haconc As Single
    Public SHM_HStoC As Single
    Public SHM_DHS0 As Single
    Public SHM_Mode As String
    Public SHM_Nohumo As Integer
    Public SHM_Sitconcfa As Single
    Public SHM_Sitconcha As Single
    Public SHM_EHA As Boolean
    Public SHM_FAxist As Boolean
    Public SHM_HAxist As Boolean
    Public SHM_Fractdiss As Double
    Public SHM_Bulk As Integer
    Public SHM_FAcalc As Boolean
    Public SHM_Humoxcomplex As Integer
    Public SHM_Hetsitei As Integer
    Public SHM_Fractnsb() As Double

    Public NICA_FAxist As Boolean
    Public NICA_HAxist As Boolean
    Public NICA_Susp As Boolean

    Public DI_Diagram As Boolean
    Public DI_Mode As String
    Public DI_Nocomp As Integer
    Public DI_Yaxis As String

    Public a(4000, 120) As Single
    Public C(4000) As Double
    Public Coname(14) As String
    Public Cotype(14) As String
    ''' <summary>
    ''' Log10 values per species row: GAU_composit raises 10 to them, and GAU_clmact sets them only
    ''' for the group species.
    ''' </summary>
    Public Gamma(4000) As Double
    Public Gk(4000) As Double
    Public Gk_Orig(4000) As Double
    Public Gx(120) As Double
    Public T(120) As Double
    Public Tttorig(120) As Double
    Public X(120) As Double
    Public Aqflag(4000) As Double
    Public Aqflag2(4000) As Integer
    Public Gaspress(10) As Double
    Public Gasp_id(10) As String
    Public Idepend(50, 3) As Integer
    Public Idfixed(100) As Integer
    Public Idx(120) As Integer
    Public Idxopen(100) As Integer
    ''' <summary>
    ''' Species id per row, taken from a record's mtot; GAU_clmact and GAU_composit choose rows by
    ''' these ids.
    ''' </summary>
    Public Idy(4000) As Integer
    Public Idydum(2000) As Integer
    Public Iexcode(100) As Integer
    Public Iso_unitconv(10) As Double
    ''' <summary>
    ''' Nn(1) + Nn(2) is the number of filled species rows that GAU_clmact loops over; GAU_Input
    ''' stores the count it adds in Nn(2).
    ''' </summary>
    Public Nn(6) As Integer
    Public Alkfct(4000) As Double
    Public Dh(4000) As Single
    Public Dha(4000) As Single
    Public Dhb(4000) As Single
    Public Iso_p(2) As Single
    Public Maxgk(4000) As Single
    ''' <summary>
    ''' Starts as a record's Phgz, is recomputed for group rows by GAU_cligz, and is squared by
    ''' GAU_clmact.
    ''' </summary>
    Public Spcz(4000) As Double
    ''' <summary>
    ''' Indexed (row within group, column from the group's mIdxcl list, group 1..6) and filled by
    ''' GAU_Input. GAU_composit visits only the nonzero entries.
    ''' </summary>
    Public Stoica(14, 14, 6) As Single
    Public Iso_elid(10) As Integer
    Public Namn(4000) As String
    Public Newexcl(100) As String
    Public Reguess(120) As String
    Public Tdissolved(120) As String

    Public SC_Numtoadd(5) As Integer
    Public SC_AdsorptionFiniteNo(3) As Integer
    Public SC_AdsorptionFiniteMolWt(3) As Double
    Public SC_Iabq(11) As Integer
    Public SC_Iads(11) As Integer
    Public SC_Multopt(11) As Boolean
    Public SC_Nosurfsites(5) As Integer
    Public SC_Radius(11) As Double
    Public SC_Ref1charge(11) As Single
    Public SC_Ref2charge(11) As Single
    Public SC_Refcharge(6, 11) As Single
    Public SC_AdsorptionFiniteName(3) As String
    Public SC_AdsorptionFiniteFirstComp(3) As Integer
    Public SC_Shape(11) As String
    Public SC_Ak0(15) As Double
    Public SC_Ak1(15) As Double
    Public SC_Bk0(111) As Double
    Public SC_Bk1(119) As Double
    Public SC_Cap1(11) As Double
    Public SC_Cap2(11) As Double
    Public SC_Ck0(134) As Double
    Public SC_Ck1(119) As Double
    Public SC_Dk0(39) As Double
    Public SC_Dk1(39) As Double
    Public SC_Solcon(11) As Double
    Public SC_Solcon2(11) As Double
    Public SC_Ssa(11) As Double

    Public DL_IntWaterRatio(11) As Single
    Public DL_Counterionvalue(11) As Integer
    Public DL_M40(11) As Integer
    Public DL_M998(11) As Integer
    Public DL_M999(11) As Integer

    Public SHM_Component1(12) As Integer
    Public SHM_M1398(11) As Integer
    Public SHM_Dbname(11) As String
    Public SHM_Gelfraction(11) As Single
    Public SHM_Actfraction(11) As Double
    Public SHM_HFAstate(11) As String
    Public SHM_HFAtype(11) As String
    Public SHM_Sitconc(11) As Double
    Public SHM_Sitconca(11) As Double
    Public SHM_Nosites(11) As Integer
    Public SHM_Comp2(6, 12, 4) As Integer
    Public SHM_Idyh(6, 12, 4) As Integer

    Public NICA_b(11) As Single
    Public NICA_fvd(11) As Double
    Public NICA_p1(11) As Single
    Public NICA_p2(11) As Single
    Public NICA_mref1(11) As Single
    Public NICA_mref2(11) As Single

    Public DI_Compname(10) As String

End Module
