Imports com.sap.bi.et.common.appl
Imports com.sap.bi.et.common.BExSB
Imports com.sap.bi.et.Communication
Imports com.sap.bi.et.Communication.RZX2
Imports com.sap.bi.et.wad.WADConst
Imports com.sap.bi.et.wad.WADServices


''' <summary>
''' Shared helpers that fetch stylesheet objects from the backend.
''' </summary>
Public Class WADBackendMimeServices

    ''' <summary>
    ''' If necessary, this function loads MimeRepository before usage.
    ''' </summary>
    Public Shared Function LoadStylesheets() As Boolean
        Log.Trace.Fail("NyI", "")

        Dim iTextLog As String = WADR3Text.R3Text("ID_DLG_PUB_MSG_TITLE_LOAD_STYLESHEETS", "Load Stylesheets")


        ' *** STEP 2: Discover UNC path to package for current user

        Dim etPackagesUnc As RSZW_IPAR_STYLESHTable
        Dim etPackageDetails As W3HTMLTable

        Dim subrc As Integer
        Dim hasErr1 As Boolean

        CommunicationFactory.RZX2.RZX2_GET_STYLESHEETS_CreateTables(etPackagesUnc, etPackageDetails)
        If subrc Then
            ' ignore errors and continue with other location as well
            CommunicationFactory.HandleSubRc(subrc, iTextLog, hasErr1)
            If hasErr1 Then ' info 
                GoTo ExitFunction
            End If
        End If

        ' Both folders go into the same request table, so a single RZX2_GET_STYLESHEETS call
        ' covers both locations.
        Dim ipStyleSheet As RSZW_IPAR_STYLESH
        ipStyleSheet = CType(etPackagesUnc.AddNew, RSZW_IPAR_STYLESH)
        ipStyleSheet.FOLDER = "SAP/PUBLIC/BW/BEx/Stylesheets"
        ipStyleSheet = CType(etPackagesUnc.AddNew, RSZW_IPAR_STYLESH)
        'missing 'S' in folder at the moment
        ipStyleSheet.FOLDER = "SAP/PUBLIC/BW/BCT/Stylesheets"

        Try
            CommunicationFactory.RZX2.RZX2_GET_STYLESHEETS(subrc, etPackagesUnc, etPackageDetails)

            Dim rfcmessages As New BICS_PROV_T_MESSAGE
            WADRFCMessageDisplay.processRFCResult(rfcmessages, subrc, "", "RZX2_GET_STYLESHEETS")

        Catch ex As Exception
            WADRFCMessageDisplay.ProcessRFCException(ex, subrc, "RZX2_GET_STYLESHEETS")
        End Try
        ' A nonzero subrc only aborts when HandleSubRc sets hasErr1. Otherwise the code falls
        ' through and reports success.
        If subrc Then
            ' ignore errors and continue with other location as well
            CommunicationFactory.HandleSubRc(subrc, iTextLog, hasErr1)
            If hasErr1 Then ' info 
                GoTo ExitFunction
            End If
        End If


        ' *** STEP 3: Success? 
        BExSBMgr.SetStatusBarWAD(BExSBMsg.EnumBEXSBState.B, WADR3Text.R3Text("IWAD_YYY", "Stylesheets successfully loaded"), _
               BExSBMsg.EnumBEXSBFocusBehaviour.POS0_NONE)

        Return True

' Reached only through the GoTo statements above. It shows the message in info state and returns
' False.
ExitFunction:
        BExSBMgr.SetStatusBarWAD(BExSBMsg.EnumBEXSBState.I, WADR3Text.R3Text("IWAD_XX", "Stylesheets could not be loaded"), _
            BExSBMsg.EnumBEXSBFocusBehaviour.POS0_NONE)

        Return False

    End Function

    ''' <summary>
    ''' If necessary, this function loads MimeRepository before usage.
    ''' </summary>
    Public Shared Function LoadMimes(ByVal iGifPath As String, ByRef aGifVersion As String, ByRef eCSSPreviewTemplate As String, Optional ByVal iForceUpdate As Boolean = False) As Boolean

        ' Only traces and returns True. None of the ByRef values are assigned, so callers get
        ' back what they passed in.
        Log.Trace.Fail("May not be called at the moment!", "")

        Return True

    End Function


End Class
