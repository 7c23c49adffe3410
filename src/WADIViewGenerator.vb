' Writes an iView definition file for a web template: an XML document whose root iView element,
' named after the template's technical name, holds a channel, a title and a PhysicalService block
' of five property parameters. GenerateiViewFile fixes the parameter values, oneParamTag and
' oneParamAttribute turn each one into nested SimplePropertyType and PropertyAttribute elements,
' and multiLineTag and oneLineTag produce the tab-indented text with every value in a CDATA
' section. Nesting is built from the inside out, so each inner string is complete before it is
' wrapped, and the finished string goes through IViewSave to StringToFileFN.
Imports System.Windows.Forms
Imports com.sap.bi.et.common
Imports com.sap.bi.et.common.BExObjects
Imports com.sap.bi.et.common.BExControls
Imports com.sap.bi.et.common.BExFileServices
Imports com.sap.bi.et.common.BExGenericFrame
Imports com.sap.bi.et.common.BExCAControls
Imports com.sap.bi.et.common.BexOpenSaveServices
Imports com.sap.bi.et.common.BExCommunication
Imports com.sap.bi.et.common.BexXMLServices

Imports com.sap.bi.et.common.Brain

Imports com.sap.bi.et.wad.WADPageObjects
Imports com.sap.bi.et.wad.WADConst
Imports com.sap.bi.et.wad.WADLowLevelServices


Friend Class WADIViewGenerator

#Region "Define Constants"
    ''' <summary>
    ''' Written as the content of the channel element of every generated iView.
    ''' </summary>
    Const cChannelName As String = "BI Web Applications"
#End Region

#Region "Module-Level Data"

    Private Shared mparamTagsBuffer As String
    Private Shared mXMLFile As String
    Private Shared mURL As String

#End Region

#Region "Module-Level Procedures"

    ''' <summary>
    ''' The same locals are reassigned for every parameter and each resulting tag is appended to
    ''' cParamTags, so the file lists System, LAF_ThemePart, SAP_BWReport, Description and
    ''' MasterLink in the order of the blocks below.
    ''' </summary>
    Private Shared Sub GenerateiViewFile(ByVal iUrl As String _
                       , ByVal iTemplate As WebTemplate _
                       , ByVal iFullFilename As String)

        Dim cRootOpeningTag As String ' Opening Root Tag
        Dim cParamTags As String ' To store the parameter tags
        Dim cParamName As String ' Parameter Name
        Dim cParamValue As String ' Parameter Value
        Dim cParamType As String ' Parameter Type
        Dim cParamPersonalization As String ' Parameter Personalization
        Dim cParamInheritance As String
        Dim cParamDescription As String
        Dim cParamDefMaster As String
        Dim cMoreInfo As Boolean

        cParamName = "System"
        ' The System parameter takes BWLogSystemName from the current connection, so generating
        ' the file depends on that connection.
        cParamValue = com.sap.bi.et.Communication.CommunicationFactory.SAPConnection.BWLogSystemName
        cParamPersonalization = "no-dialog"
        cParamType = "non-final"
        cParamInheritance = CStr(False)
        cParamDescription = ""
        cParamDefMaster = ""
        cMoreInfo = False
        cParamTags = oneParamTag(cParamName, cParamValue, cParamPersonalization, cParamType, cParamInheritance, cParamDescription, cParamDefMaster, cMoreInfo)

        cParamName = "LAF_ThemePart"
        cParamValue = "BIReports30"
        cParamPersonalization = "none"
        cParamType = "non-final"
        cParamInheritance = "select[sapbwreports,BIReports30]"
        cParamDescription = "Look and Feel Theme Part for BW Reports (""sapbwreports"" for  BW 2.0, ""BIRports30"" for BW 3.0)"
        cParamDefMaster = "false"
        cMoreInfo = True
        cParamTags = cParamTags & oneParamTag(cParamName, cParamValue, cParamPersonalization, cParamType, cParamInheritance, cParamDescription, cParamDefMaster, cMoreInfo)

        cParamName = "SAP_BWReport"
        ' Example: template ZT_SALES gives cmd=ldoc&TEMPLATE_ID=ZT_SALES; the ampersand needs no
        ' escaping because oneLineTag puts the value in CDATA.
        cParamValue = "cmd=ldoc&TEMPLATE_ID=" & iTemplate.TechName
        cParamPersonalization = "no-dialog"
        cParamType = "non-final"
        cParamInheritance = "string"
        cParamDescription = "BW Report Id (Key Property)"
        cParamDefMaster = "false"
        cMoreInfo = True
        cParamTags = cParamTags & oneParamTag(cParamName, cParamValue, cParamPersonalization, cParamType, cParamInheritance, cParamDescription, cParamDefMaster, cMoreInfo)

        cParamName = "Description"
        cParamValue = iTemplate.TxtLG
        cParamPersonalization = "no-dialog"
        cParamType = "non-final"
        cParamInheritance = False
        cParamDescription = ""
        cParamDefMaster = ""
        cMoreInfo = False
        cParamTags = cParamTags & oneParamTag(cParamName, cParamValue, cParamPersonalization, cParamType, cParamInheritance, cParamDescription, cParamDefMaster, cMoreInfo)

        cParamName = "MasterLink"
        cParamValue = "global/services/installed/SAPApplication.BWReport"
        cParamPersonalization = "no-dialog"
        cParamType = "non-final"
        cParamInheritance = False
        cParamDescription = ""
        cParamDefMaster = ""
        cMoreInfo = False
        cParamTags = cParamTags & oneParamTag(cParamName, cParamValue, cParamPersonalization, cParamType, cParamInheritance, cParamDescription, cParamDefMaster, cMoreInfo)

        'create the iview-tag
        cRootOpeningTag = oneLineTag("channel", cChannelName, 1) & oneLineTag("title", iTemplate.TxtLG, 1) & multiLineTag("params", multiLineTag("PhysicalService", cParamTags, 2), 1)
        ' The root is wrapped last, around the channel, title and params strings at indent 0, with
        ' the template's technical name as its name attribute.
        cRootOpeningTag = multiLineTag("iView", cRootOpeningTag, 0, "name=""" & iTemplate.TechName & """ type=""Java""")


        'save file
        IViewSave(iFullFilename, cRootOpeningTag, 450)
    End Sub


    ''' <summary>
    ''' Writes the finished XML string unchanged to iFullFilename through StringToFileFN.
    ''' </summary>
    Private Shared Sub IViewSave( _
                                ByRef iFullFilename As String _
                                , ByRef iXMLFile As String _
                                , Optional ByRef iViewHeight As Short = 500 _
                                )
        'write a new Launchpad Definition File
        StringToFileFN(iFullFilename, iXMLFile)

    End Sub

#Region " Search for Server and System "

    Private Shared Function getServer(ByVal iUrl As String) As String

        Dim lntx As String
        Dim lSys As String

        lntx = Right(iUrl, Len(iUrl) - InStr(1, iUrl, "//") - 1)
        lSys = Left(lntx, InStr(1, lntx, "/") - 1)

        Return lSys

    End Function

#End Region

#Region " Creates a Several Parameter tags "

    ''' <summary>
    ''' With iMoreInfo True the Value is followed by five PropertyAttribute children (type,
    ''' personalization, inheritance, plainDescription, isDefinedByMaster); with False only
    ''' personalization and inheritance follow it. Either way the element is typed
    ''' SimplePropertyType at indent 4.
    ''' </summary>
    Private Shared Function oneParamTag(ByRef paramName As String, _
                                        ByRef paramValue As String, _
                                        ByRef paramPersonalization As String, _
                                        ByRef paramInheritance As String, _
                                        Optional ByRef paramType As String = "", _
                                        Optional ByRef paramDescription As String = "", _
                                        Optional ByRef paramDefMaster As String = "", _
                                        Optional ByRef iMoreInfo As Boolean = False) As String

        Dim lText As String

        If iMoreInfo Then
            Dim lParamAttributes As String

            lParamAttributes = _
                     oneLineTag("Value", paramValue, 5) _
                   + oneParamAttribute("""type""", paramType) _
                   + oneParamAttribute("""personalization""", paramPersonalization) _
                   + oneParamAttribute("""inheritance""", paramInheritance) _
                   + oneParamAttribute("""plainDescription""", paramDescription) _
                   + oneParamAttribute("""isDefinedByMaster""", paramDefMaster)

            lText = multiLineTag(paramName, lParamAttributes, 4, " type=""SimplePropertyType""")

        Else
            Dim lParamAttributes As String

            lParamAttributes = _
                     oneLineTag("Value", paramValue, 5) _
                   + oneParamAttribute("""personalization""", paramPersonalization) _
                   + oneParamAttribute("""inheritance""", paramInheritance)

            lText = multiLineTag(paramName, lParamAttributes, 4, " type=""SimplePropertyType""")

        End If

        Return lText

    End Function

    ''' <summary>
    ''' lName must arrive already quoted, as in """type""", because it is pasted straight after
    ''' name= in the attribute text; the result is a PropertyAttribute at indent 5 with its Value at
    ''' indent 6, always marked final="false".
    ''' </summary>
    Private Shared Function oneParamAttribute(ByRef lName As String, ByRef lValue As String)
        Dim lValueTag As String
        Dim lText As String

        lValueTag = oneLineTag("Value", lValue, 6)

        lText = multiLineTag("PropertyAttribute", _
                             lValueTag, _
                             5, _
                             " name=" + lName + " final=""false""")

        Return lText

    End Function

#End Region

#Region " Creates a Multi-line parameter with attributes "

    ''' <summary>
    ''' Emits tagIndent tabs, the opening tag with tagParam after one space when tagParam is not
    ''' empty, a line break, tagValue unchanged, then the closing tag at the same indent; tagValue
    ''' is expected to end with its own line break, as every caller's inner tags do.
    ''' </summary>
    Private Shared Function multiLineTag(ByRef tagName As String _
                    , ByRef tagValue As String _
                    , ByRef tagIndent As Byte _
                    , Optional ByRef tagParam As String = "" _
                    ) As String

        multiLineTag = CStr(New String(vbTab, tagIndent) & "<" & tagName & IIf(Len(tagParam) = 0, "", " ") & tagParam & ">" & vbCrLf _
                   & tagValue _
                   & New String(vbTab, tagIndent) & "</" & tagName & ">" & vbCrLf)
    End Function

#End Region

#Region " Creates a 1-line parameter "

    Private Shared Function oneLineTag(ByRef tagName As String _
                    , ByRef tagValue As String _
                    , ByRef tagIndent As Byte _
                    ) As String

        ' CDATA lets values such as the report command with its ampersand pass without escaping;
        ' tagIndent gives the number of leading tabs.
        oneLineTag = CStr(New String(vbTab, tagIndent) & "<" & tagName & "><![CDATA[" & tagValue & "]]></" & tagName & ">" & vbCrLf)

    End Function

#End Region

#End Region

End Class
