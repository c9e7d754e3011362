<?xml version="1.0" encoding="utf-8"?>
<!-- SQL creating the Oracle database of a solution (DatabaseConfigurator; input: the database component /module) -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
<xsl:output method="text"/>
<xsl:template match="/module">connect SYS/<xsl:value-of select="database.software.orainternalpwd"/> AS SYSDBA
startup nomount
create database <xsl:value-of select="database.adonix.orasid"/>
  maxdatafiles <xsl:value-of select="database.adonix.oranbfiles"/>
  logfile '<xsl:value-of select="database.adonix.oradirlog1"/>/redo01.log' size 100M,
          '<xsl:value-of select="database.adonix.oradirlog2"/>/redo02.log' size 100M
  datafile '<xsl:value-of select="database.adonix.oradirsys"/>/system01.dbf' size <xsl:value-of select="database.adonix.orasizsys"/>M
  default temporary tablespace TEMP tempfile '<xsl:value-of select="database.adonix.oradirtmp"/>/temp01.dbf' size <xsl:value-of select="database.adonix.orasiztmp"/>M
  undo tablespace UNDOTBS datafile '<xsl:value-of select="database.adonix.oradirundo"/>/undo01.dbf' size <xsl:value-of select="database.adonix.orasizundo"/>M;
alter system set processes=<xsl:value-of select="database.adonix.oranbprocess"/> scope=spfile;
alter system set undo_retention=<xsl:value-of select="database.adonix.oraundotimret"/>;
alter user SYSTEM identified by <xsl:value-of select="database.software.sqlsystempwd"/>;
exit
</xsl:template>
</xsl:stylesheet>
