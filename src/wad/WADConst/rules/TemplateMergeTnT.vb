Namespace Global.com.sap.bi.et.wad.WADConst.rules

    ''' <summary>
    ''' Merge rule of a template include (TnT): the TEMPLATE_INCLUDE_ITEM named TNTITEMNAME at
    ''' include depth TNTLEVEL whose TEMPLATE parameter is TNTTEMPLATENAME gets one
    ''' bi:tnt_merge element (template = the included name) holding copies of the top-level
    ''' bi:item elements of TNTINCLUDEFILE. Merged content of the item from an earlier merge is
    ''' replaced; merged content inside the include file is not copied. The TEMPLATE parameters
    ''' of the include items copied in are marked temp="X": the next depth expands them, then
    ''' MergeTnt removes them. An include of a template already merged above the item is not
    ''' expanded again, so a cycle of includes ends.
    ''' </summary>
    Public Class TemplateMergeTnT
        Public Const rule As String = "<xsl:stylesheet version='1.0' xmlns:xsl='http://www.w3.org/1999/XSL/Transform' xmlns:bi='http://xml.sap.com/2005/01/bi/wad/bisp'>
  <xsl:output method='xml' omit-xml-declaration='yes'/>
  <xsl:param name='TNTTEMPLATENAME'/>
  <xsl:param name='TNTITEMNAME'/>
  <xsl:param name='TNTLEVEL'/>
  <xsl:param name='TNTINCLUDEFILE'/>
  <xsl:template match='@*|node()'>
    <xsl:copy><xsl:apply-templates select='@*|node()'/></xsl:copy>
  </xsl:template>
  <xsl:template match='bi:item'>
    <xsl:copy>
      <xsl:choose>
        <xsl:when test='@type=""TEMPLATE_INCLUDE_ITEM"" and @name=$TNTITEMNAME and count(ancestor::bi:item[@type=""TEMPLATE_INCLUDE_ITEM""])=$TNTLEVEL and bi:param[@name=""TEMPLATE""]/@value=$TNTTEMPLATENAME and not(ancestor::bi:tnt_merge[@template=$TNTTEMPLATENAME])'>
          <xsl:apply-templates select='@*|node()[not(self::bi:tnt_merge)]'/>
          <bi:tnt_merge template='{$TNTTEMPLATENAME}'>
            <xsl:apply-templates select='$TNTINCLUDEFILE//bi:item[not(ancestor::bi:item)]' mode='inc'/>
          </bi:tnt_merge>
        </xsl:when>
        <xsl:otherwise><xsl:apply-templates select='@*|node()'/></xsl:otherwise>
      </xsl:choose>
    </xsl:copy>
  </xsl:template>
  <xsl:template match='@*|node()' mode='inc'>
    <xsl:copy><xsl:apply-templates select='@*|node()' mode='inc'/></xsl:copy>
  </xsl:template>
  <xsl:template match='bi:tnt_merge' mode='inc'/>
  <xsl:template match='bi:item[@type=""TEMPLATE_INCLUDE_ITEM""]/bi:param[@name=""TEMPLATE""]' mode='inc'>
    <xsl:copy><xsl:apply-templates select='@*' mode='inc'/><xsl:attribute name='temp'>X</xsl:attribute><xsl:apply-templates select='node()' mode='inc'/></xsl:copy>
  </xsl:template>
</xsl:stylesheet>"
    End Class

    ''' <summary>
    ''' Cleanse rule of the template includes: drops merged content (bi:tnt_merge) whose include
    ''' item no longer names its template. With TNTCLEANSEALL = "X" it drops all merged content,
    ''' which gives the template as it was before the merge (WebTemplate.CleanseTnTBeforeSave).
    ''' </summary>
    Public Class TemplateMergeTnTCleanse
        Public Const rule As String = "<xsl:stylesheet version='1.0' xmlns:xsl='http://www.w3.org/1999/XSL/Transform' xmlns:bi='http://xml.sap.com/2005/01/bi/wad/bisp'>
  <xsl:output method='xml' omit-xml-declaration='yes'/>
  <xsl:param name='TNTCLEANSEALL'/>
  <xsl:template match='@*|node()'>
    <xsl:copy><xsl:apply-templates select='@*|node()'/></xsl:copy>
  </xsl:template>
  <xsl:template match='bi:tnt_merge'>
    <xsl:if test='not($TNTCLEANSEALL=""X"") and (ancestor::bi:tnt_merge or ../bi:param[@name=""TEMPLATE""]/@value=@template)'>
      <xsl:copy><xsl:apply-templates select='@*|node()'/></xsl:copy>
    </xsl:if>
  </xsl:template>
</xsl:stylesheet>"
    End Class

End Namespace
