<?xml version="1.0" encoding="utf-8"?>
<!-- The parts that the three views share: the parameters that Weather.TransformArguments passes,
     the title, today's conditions, the extended days and the service's error. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" omit-xml-declaration="yes"/>
  <xsl:param name="imgroot" select="'images'"/>
  <xsl:param name="iconlarge" select="'64x64'"/>
  <xsl:param name="iconsmall" select="'64x64'"/>
  <xsl:param name="location" select="''"/>
  <xsl:param name="showdetails" select="true()"/>
  <xsl:param name="timestamp" select="false()"/>
  <xsl:param name="feelslike"/>
  <xsl:param name="uv"/>
  <xsl:param name="dewpoint"/>
  <xsl:param name="humidity"/>
  <xsl:param name="visibility"/>
  <xsl:param name="pressure"/>
  <xsl:param name="wind"/>
  <xsl:param name="and"/>
  <xsl:param name="at"/>
  <xsl:param name="daylight"/>
  <xsl:param name="extended"/>

  <xsl:template match="/error">
    <div class="WeatherError"><xsl:value-of select="err"/></div>
  </xsl:template>

  <xsl:template name="title">
    <xsl:choose>
      <xsl:when test="$location = 'obst'"><div class="WeatherTitle"><xsl:value-of select="cc/obst"/></div></xsl:when>
      <xsl:when test="$location = 'dnam'"><div class="WeatherTitle"><xsl:value-of select="loc/dnam"/></div></xsl:when>
    </xsl:choose>
  </xsl:template>

  <xsl:template name="today">
    <table class="WeatherToday">
      <tr>
        <td><img src="{$imgroot}/{$iconlarge}/{cc/icon}.png" alt="{cc/t}"/></td>
        <td>
          <div class="WeatherTemperature"><xsl:value-of select="cc/tmp"/>&#176;<xsl:value-of select="head/ut"/></div>
          <div class="WeatherConditions"><xsl:value-of select="cc/t"/></div>
        </td>
      </tr>
      <xsl:if test="$showdetails">
        <tr><td><xsl:value-of select="$feelslike"/></td><td><xsl:value-of select="cc/flik"/>&#176;<xsl:value-of select="head/ut"/></td></tr>
        <tr><td><xsl:value-of select="$uv"/></td><td><xsl:value-of select="cc/uv/i"/>&#160;<xsl:value-of select="cc/uv/t"/></td></tr>
        <tr><td><xsl:value-of select="$dewpoint"/></td><td><xsl:value-of select="cc/dewp"/>&#176;<xsl:value-of select="head/ut"/></td></tr>
        <tr><td><xsl:value-of select="$humidity"/></td><td><xsl:value-of select="cc/hmid"/>%</td></tr>
        <tr><td><xsl:value-of select="$visibility"/></td><td><xsl:value-of select="cc/vis"/>&#160;<xsl:value-of select="head/ud"/></td></tr>
        <tr><td><xsl:value-of select="$pressure"/></td><td><xsl:value-of select="cc/bar/r"/>&#160;<xsl:value-of select="head/up"/>&#160;<xsl:value-of select="cc/bar/d"/></td></tr>
        <tr><td><xsl:value-of select="$wind"/></td><td><xsl:value-of select="cc/wind/t"/>&#160;<xsl:value-of select="$at"/>&#160;<xsl:value-of select="cc/wind/s"/>&#160;<xsl:value-of select="head/us"/></td></tr>
        <tr><td><xsl:value-of select="$daylight"/></td><td><xsl:value-of select="loc/sunr"/>&#160;<xsl:value-of select="$and"/>&#160;<xsl:value-of select="loc/suns"/></td></tr>
      </xsl:if>
    </table>
    <xsl:if test="$timestamp">
      <div class="WeatherTimestamp"><xsl:value-of select="cc/lsup"/></div>
    </xsl:if>
  </xsl:template>

  <xsl:template name="extended">
    <table class="WeatherExtended">
      <tr><th colspan="{count(dayf/day[@d &gt; 0])}"><xsl:value-of select="$extended"/></th></tr>
      <tr>
        <xsl:for-each select="dayf/day[@d &gt; 0]">
          <td class="WeatherDay">
            <div><xsl:value-of select="@t"/>&#160;<xsl:value-of select="@dt"/></div>
            <img src="{$imgroot}/{$iconsmall}/{part[@p='d']/icon}.png" alt="{part[@p='d']/t}"/>
            <div><xsl:value-of select="part[@p='d']/t"/></div>
            <div><xsl:value-of select="hi"/>&#176; / <xsl:value-of select="low"/>&#176;</div>
          </td>
        </xsl:for-each>
      </tr>
    </table>
  </xsl:template>
</xsl:stylesheet>
