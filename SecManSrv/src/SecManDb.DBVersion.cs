/*
 * Reads the database schema version from the DBConfig table, turns it into one number and reports
 * whether it lies in the supported range, and looks up a property definition's Id by type, subtype
 * and name. Both lookups run an ADODB command on the shared Connection, read only the first
 * returned row and then close the recordset. CheckDBVersionOK relies on ParseDBVersion to get the
 * numeric form of the version text.
 */
using System;
using System.Linq;
using System.Data;
using System.Runtime.InteropServices;
using System.Xml.XPath;
using System.Xml.Serialization;

namespace SecManSrv
{
    partial class SecManDb
    {
        //Проверка версии базы данных
        public int CheckDBVersionOK()
        {
            int iRetVal = 0;
            String sDbVersion = "";

            ADODB.Command Cmd = new ADODB.Command();
            Cmd.ActiveConnection = Connection;
            Cmd.CommandType = ADODB.CommandTypeEnum.adCmdText;

            String cmdStr = "SELECT DBConfig.* FROM DBConfig WHERE DBConfig.ConfigItemName = \"DBVersion\";";
            Cmd.CommandText = cmdStr;

            Object recordsAffected = 0;
            ADODB.Recordset Definitions = Cmd.Execute(out recordsAffected, Type.Missing, -1);

            // MoveFirst is called only when the recordset has rows, because ADO raises an error
            // when MoveFirst is called on an empty recordset.
            if (!Definitions.BOF && !Definitions.EOF)
                Definitions.MoveFirst();

            // With no DBVersion row the version stays empty, which counts as too old.
            if (!Definitions.EOF)
            {
                if (!DBNull.Value.Equals(Definitions.Fields["ConfigData"].Value))
                    sDbVersion = Definitions.Fields["ConfigData"].Value.ToString();
            }

            Definitions.Close();

            // Major counts millions and minor counts ten-thousands, so "1.10.1" gives 1100001. A
            // major-only "1" gives 1000000, and an empty or non-numeric version gives 0.
            Int64 iVerFormatted = 0;
            // An empty or non-numeric part makes Convert.ToInt64 throw FormatException. That
            // exception is swallowed here, so the value stays 0 and the check below returns -2.
            try { iVerFormatted = ParseDBVersion(sDbVersion); } catch (FormatException) { }
            // The accepted range runs from 1.10.1 inclusive up to 1.20.0 exclusive. For example,
            // "1.19.5" gives 1190005 and is accepted, while "1.20" gives 1200000 and returns -1.
            long iVerMin = 1100001;
            long iVerMax = 1200000;

            if (iVerFormatted < iVerMin)
            {
                iRetVal = -2;
            }
            else if (iVerFormatted >= iVerMax)
            {
                iRetVal = -1;
            }

            // Returns 0 when the version is accepted, -2 when it is too old and -1 when it is too
            // new.
            return iRetVal;
        }
        /// <summary>
        /// Splits the text on dots; missing parts count as zero and parts after the third are
        /// ignored. An empty string splits into one empty part, and that empty part makes this
        /// method throw FormatException.
        /// </summary>
        public long ParseDBVersion(String sDBVersion)
        {
            Int64 iMajorVer = 0;
            Int64 iMinorVer = 0;
            Int64 iSubVer = 0;


            String[] ver = sDBVersion.Split('.');

            if (ver.Length > 0)
                iMajorVer = Convert.ToInt64(ver[0]);

            if (ver.Length > 1)
                iMinorVer = Convert.ToInt64(ver[1]);

            if (ver.Length > 2)
                iSubVer = Convert.ToInt64(ver[2]);

            return (iMajorVer * 1000000) + (iMinorVer * 10000) + iSubVer;
        }


        /// <summary>
        /// Returns the Id of the first PropertyDefs row that matches all three values. It returns 0
        /// when no row matches, when the Id is null, or when any exception is raised.
        /// </summary>
        public long GetPropertyDefId(String sType, String sSubType, String sName)
        {
            Int64 iRetVal = 0;

            try
            {
                ADODB.Command cmd = new ADODB.Command();
                cmd.ActiveConnection = Connection;
                cmd.CommandType = ADODB.CommandTypeEnum.adCmdText;

                //Params
                cmd.Parameters.Append(cmd.CreateParameter(
                    "PropertyDefTypeParam",
                    ADODB.DataTypeEnum.adVarChar,
                    ADODB.ParameterDirectionEnum.adParamInput,
                    255,
                    sType));
                cmd.Parameters.Append(cmd.CreateParameter(
                    "PropertyDefSubTypeParam",
                    ADODB.DataTypeEnum.adVarChar,
                    ADODB.ParameterDirectionEnum.adParamInput,
                    255,
                    sSubType));
                cmd.Parameters.Append(cmd.CreateParameter(
                    "PropertyDefNameParam",
                    ADODB.DataTypeEnum.adVarChar,
                    ADODB.ParameterDirectionEnum.adParamInput,
                    255,
                    sName));

                string cmdStr = "SELECT PropertyDefs.* From PropertyDefs ";
                cmdStr += "WHERE (((PropertyDefs.Type)=[PropertyDefTypeParam])" +
                    " AND ((PropertyDefs.SubType)=[PropertyDefSubTypeParam])" +
                    " AND ((PropertyDefs.Name)=[PropertyDefNameParam]));";

                cmd.CommandText = cmdStr;

                object recordsAffected = 0;
                ADODB.Recordset rs = cmd.Execute(out recordsAffected, Type.Missing, -1);

                if (!rs.BOF && !rs.EOF)
                    rs.MoveFirst();

                if (!rs.EOF)
                {
                    if (!DBNull.Value.Equals(rs.Fields["Id"].Value))
                        iRetVal = Convert.ToInt64(rs.Fields["Id"].Value);
                }
                rs.Close();
            }
            catch (Exception ex)
            {
                // The error is only logged, so callers cannot tell a failure apart from a missing
                // definition; both give 0.
                m_objLog.LogMsg("EXCEPTION GetPropertyDefId: " + ex.Message);
            }

            return iRetVal;
        }
    }
}
