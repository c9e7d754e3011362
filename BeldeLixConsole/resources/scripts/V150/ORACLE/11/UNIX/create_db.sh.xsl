<?xml version="1.0" encoding="utf-8"?>
<!-- Shell script creating the Oracle database of a solution (DatabaseConfigurator; input: the database component /module) -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
<xsl:output method="text"/>
<xsl:template match="/module">#!/bin/sh
# Creates the database <xsl:value-of select="database.adonix.orasid"/>
ORACLE_SID=<xsl:value-of select="database.adonix.orasid"/>; export ORACLE_SID
ORACLE_HOME=<xsl:value-of select="database.software.dbhome"/>; export ORACLE_HOME
"$ORACLE_HOME/bin/sqlplus" -S /nolog @<xsl:value-of select="database.adonix.oradirscr"/>/create_db.sql &gt; <xsl:value-of select="database.adonix.dbdirtra"/>/create_db.log
</xsl:template>
</xsl:stylesheet>
