/*
 * Reads and writes per-user property values, stored as text in UserProperties and found by the
 * property's name in PropertyDefs, through parameterized ADODB commands on the shared Connection.
 * Each write stamps the row with the current seconds since the Unix epoch. Setting "Password" or
 * "Remote password" also records password history and resets "Change password" to False, all with
 * one timestamp. The long and bool getters parse the result of the string getter. The string-based
 * update and read methods catch every exception and return false instead.
 */
using System;
using System.Linq;
using ADODB;

namespace SecManSrv
{
    internal partial class SecManDb
    {
        public long SecondsSince1970()
        {
            // Convert.ToInt32 rounds the elapsed UTC seconds to the nearest whole number, e.g.
            // 10.6 seconds becomes 11, before the result widens to long.
            return Convert.ToInt32((DateTime.UtcNow - new DateTime(1970, 1, 1)).TotalSeconds);
        }

        public long DaysSince1970()
        {
            // TotalDays is rounded rather than truncated, so after midday UTC the current day is
            // already counted.
            return Convert.ToInt32((DateTime.UtcNow - new DateTime(1970, 1, 1)).TotalDays);
        }

        public bool UpdateUserProperty(User objUser, string sProperty, bool boolValue)
        {
            return UpdateUserProperty(objUser, sProperty, ConvertBoolToString(boolValue));
        }

        public bool UpdateUserProperty(User objUser, string sProperty, string sValue)
        {
            bool boolRet = false;

            try
            {
                // One timestamp is taken up front so the property row, the history entry and the
                // Change password reset all carry the same time.
                long updateTime = SecondsSince1970();
                
                boolRet = UpdateUserPropertyValue(objUser, sProperty, sValue, updateTime);

                if (boolRet)
                {
                    // Names are matched case-insensitively, and only after the main update
                    // succeeded.
                    if (String.Compare(sProperty, "Password", true) == 0 
                        ||String.Compare(sProperty, "Remote password", true) == 0)
                    {
                        UpdatePasswordHistory(objUser, sValue, updateTime);

                        // The method's result becomes the outcome of this reset; the history
                        // call's result is not checked.
                        boolRet = UpdateUserPropertyValue(objUser, "Change password", "False", updateTime);
                    }
                }

            }
            catch
            {
            }

            return boolRet;
        }

        public bool UpdateUserPropertyValue(User objUser, string sProperty, string sValue, long lUpdateTime)
        {
            bool boolRet = false;

            try
            {
                Command objCmd = new Command();
                // The bracketed names are placeholders that ADODB binds by position, so the Append
                // calls below must stay in the same order they appear in the SQL.
                string sSQL = "UPDATE PropertyDefs INNER JOIN UserProperties ON PropertyDefs.Id = UserProperties.PropertyDefId SET UserProperties.[Value] = [ValueParam], UserProperties.UpdateTime = [UpdateTimeParam] ";
                sSQL += "WHERE (((UserProperties.UserIdId)=[UserIdIdParam]) AND ((PropertyDefs.Name)=[PropertyNameParam]));";
                object recordAffected = 0;

                objCmd.ActiveConnection = Connection;
                objCmd.CommandType = CommandTypeEnum.adCmdText;

                objCmd.Parameters.Append(objCmd.CreateParameter("ValueParam", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 255, sValue));
                // The numeric timestamp is sent as varchar and stored as text alongside the value.
                objCmd.Parameters.Append(objCmd.CreateParameter("UpdateTimeParam", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 255, lUpdateTime));
                objCmd.Parameters.Append(objCmd.CreateParameter("UserIdIdParam", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 255, objUser.Id));
                objCmd.Parameters.Append(objCmd.CreateParameter("PropertyNameParam", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 255, sProperty));

                objCmd.CommandText = sSQL;

                // Success is reported even when no row matched, because recordAffected is never
                // inspected; a missing property row is not created.
                objCmd.Execute(out recordAffected);
                boolRet = true;
            }
            catch
            {
            }

            return boolRet;
        }

        public bool GetUserPropertyValue(User objUser, string sPropertyName, out long lValue, out long lUpdateTime)
        {
            bool boolRet = false;
            lValue = 0;
            lUpdateTime = 0;
            string sValue;

            if (GetUserPropertyValue(objUser, sPropertyName, out sValue, out lUpdateTime))
            {
                // Non-numeric or out-of-range text makes Convert.ToInt32 throw, and nothing here
                // catches it.
                lValue = Convert.ToInt32(sValue);
                boolRet = true;
            }

            return boolRet;
        }

        public bool GetUserPropertyValue(User objUser, string sPropertyName, out bool boolValue, out long lUpdateTime)
        {
            bool boolRet = false;
            boolValue = false;
            lUpdateTime = 0;
            string sValue;

            if (GetUserPropertyValue(objUser,sPropertyName, out sValue, out lUpdateTime))
            {
                // Any text other than "True", in any casing, yields false while the call still
                // reports success.
                if (String.Compare(sValue, "True", true) == 0)
                {
                    boolValue = true;
                }
                boolRet = true;
            }

            return boolRet;
        }

        public bool GetUserPropertyValue(User objUser, string sPropertyName, out string sValue, out long lUpdateTime)
        {
            bool boolRet = false;
            sValue = "";
            lUpdateTime = 0;

            try
            {
                Command objCommand = new Command();
                string sSQL = "SELECT UserProperties.Value, UserProperties.UpdateTime ";
                sSQL += "FROM PropertyDefs INNER JOIN UserProperties ON PropertyDefs.Id = UserProperties.PropertyDefId ";
                sSQL += "WHERE(((UserProperties.UserIdId) =[UserIdIdParam]) AND((PropertyDefs.Name) =[PropertyNameParam]));";

                object recordAffected = 0;

                objCommand.ActiveConnection = Connection;
                objCommand.CommandType = CommandTypeEnum.adCmdText;
                objCommand.Parameters.Append(objCommand.CreateParameter("UserIdIdParam", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 255, objUser.Id));
                objCommand.Parameters.Append(objCommand.CreateParameter("PropertyNameParam", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 255, sPropertyName));

                objCommand.CommandText = sSQL;

                Recordset rs = objCommand.Execute(out recordAffected);

                // Only the first matching row is read; if the query returns none, both outputs
                // keep their defaults.
                if (!rs.BOF && !rs.EOF)
                {
                    rs.MoveFirst();
                }

                if (!rs.EOF)
                {
                    // A null value leaves the result false even though the update time below may
                    // still be filled in.
                    if (!DBNull.Value.Equals(rs.Fields[0].Value))
                    {
                        sValue = rs.Fields[0].Value.ToString().Trim();
                        boolRet = true;
                    }

                    if (!DBNull.Value.Equals(rs.Fields[1].Value))
                    {
                        // The stored text time is parsed back to long; a parse failure is caught
                        // below, after sValue may already be set.
                        lUpdateTime = Convert.ToInt64(rs.Fields[1].Value.ToString());
                    }
                }
                rs.Close();
            }
            catch
            {
            }

            return boolRet;
        }
    }
}
