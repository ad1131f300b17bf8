/*
 * Reads per-user and global property values from the database through parameterised text commands
 * on the shared Connection, and appends rows to the password history table. The string overload of
 * GetUserGlobalPropertyValue runs the query; the long and bool overloads call it and convert its
 * trimmed result. UpdatePasswordHistory reads the "Password reuse period" global property,
 * compares it with the password's age in days, and inserts a history row unless the password is
 * still within that period. The two static helpers map bool values to and from the "True" and
 * "False" strings that the bool overload also recognises.
 */
using System;

namespace SecManSrv
{
    ///////////////////////////////////////////////////////////
    // Access database class
    internal partial class SecManDb
    {
        ///////////////////////////////////////////////////////////
        // Architecture services

        public bool GetUserPropertyValue(long lUserIdId, long lPropertyDefId, out string sValue, out long lUpdateTime)
        {
            // Result is true only when a non-null Value is found; every failure, including an
            // exception, leaves the defaults in place and returns false.
            bool bRes = false;
            sValue = "";
            lUpdateTime = 0;

            try
            {
                // Create a command object
                ADODB.Command ADOCommand = new ADODB.Command();
                ADOCommand.ActiveConnection = Connection;
                ADOCommand.CommandType = ADODB.CommandTypeEnum.adCmdText;

                // Setup the parameters
                ADODB.Parameter ADOParameter;
                // The numeric ids are passed as adVarChar parameters; they are bound in the order
                // appended, so this order must match the order the bracketed names appear in the
                // query.
                ADOParameter = ADOCommand.CreateParameter("UserIdIdParam", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 255, lUserIdId);
                ADOCommand.Parameters.Append(ADOParameter);
                ADOParameter = ADOCommand.CreateParameter("PropertyDefIdParam", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 255, lPropertyDefId);
                ADOCommand.Parameters.Append(ADOParameter);

                string sCmd = "SELECT UserProperties.Value, UserProperties.UpdateTime ";
                sCmd += "FROM PropertyDefs INNER JOIN UserProperties ON PropertyDefs.Id = UserProperties.PropertyDefId ";
                sCmd += "WHERE(((UserProperties.UserIdId) =[UserIdIdParam]) AND((PropertyDefs.Id) =[PropertyDefIdParam]));";

                ADOCommand.CommandText = sCmd;

                // Retrieve the information
                object records = 0;
                ADODB.Recordset objRS = ADOCommand.Execute(out records);
                // Only the first matching row is read; an empty recordset has BOF and EOF both
                // set, so it skips the move and the read below.
                if (!objRS.BOF && !objRS.EOF)
                {
                    objRS.MoveFirst();
                }
                if (!objRS.EOF)
                {
                    if (!System.DBNull.Value.Equals(objRS.Fields[0].Value))
                    {
                        sValue = objRS.Fields[0].Value.ToString().Trim();
                        bRes = true;
                    }
                    // UpdateTime is read whether or not Value was null, so lUpdateTime can be set
                    // while the method still returns false.
                    if (!System.DBNull.Value.Equals(objRS.Fields[1].Value))
                    {
                        // The field is converted through its string form; a value that does not
                        // parse as a 64-bit integer throws, is caught below, and makes the method
                        // return false even if Value was already read.
                        lUpdateTime = Convert.ToInt64(objRS.Fields[1].Value.ToString());
                    }
                }
                objRS.Close();
            }
            catch
            {
            }

            return bRes;
        }

        public bool GetUserGlobalPropertyValue(string sPropertyName, out long lValue)
        {
            bool bRes = false;
            lValue = 0;

            string sStrValue;
            if (GetUserGlobalPropertyValue(sPropertyName, out sStrValue))
            {
                // There is no try block here, so a stored value that is not an integer, or that
                // falls outside the 32-bit range, throws out to the caller.
                lValue = Convert.ToInt32(sStrValue);
                bRes = true;
            }

            return bRes;
        }

        public bool GetUserGlobalPropertyValue(string sPropertyName, out bool boolValue)
        {
            bool bRes = false;
            boolValue = false;

            string sStrValue;
            if (GetUserGlobalPropertyValue(sPropertyName, out sStrValue))
            {
                // The comparison ignores case, so "TRUE" and "true" both give true; any other
                // text, such as "Yes" or "1", gives false but the method still returns true.
                if (String.Compare(sStrValue, "True", true) == 0)
                {
                    boolValue = true;
                }
                bRes = true;
            }

            return bRes;
        }

        public bool GetUserGlobalPropertyValue(string sPropertyName, out string sValue)
        {
            bool bRes = false;
            sValue = "";

            try
            {
                // Create a command object
                ADODB.Command ADOCommand = new ADODB.Command();
                ADOCommand.ActiveConnection = Connection;
                ADOCommand.CommandType = ADODB.CommandTypeEnum.adCmdText;

                // Setup the parameters
                ADODB.Parameter ADOParameter;
                // The property is looked up by its definition name rather than its id; if several
                // rows match, only the first is used.
                ADOParameter = ADOCommand.CreateParameter("PropertyNameParam", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 255, sPropertyName);
                ADOCommand.Parameters.Append(ADOParameter);

                string sCmd = "SELECT UserGlobalProperties.Value ";
                sCmd += "FROM PropertyDefs INNER JOIN UserGlobalProperties ON PropertyDefs.Id = UserGlobalProperties.PropertyDefId ";
                sCmd += "WHERE(((PropertyDefs.Name) = [PropertyNameParam]));";

                ADOCommand.CommandText = sCmd;

                // Retrieve the information
                object records = 0;
                ADODB.Recordset objRS = ADOCommand.Execute(out records);
                if (!objRS.BOF && !objRS.EOF)
                {
                    objRS.MoveFirst();
                }
                if (!objRS.EOF)
                {
                    if (!System.DBNull.Value.Equals(objRS.Fields[0].Value))
                    {
                        sValue = objRS.Fields[0].Value.ToString().Trim();
                        bRes = true;
                    }
                }
                objRS.Close();
            }
            catch
            {
            }

            return bRes;
        }

        private bool UpdatePasswordHistory(User objUser, string sPassword, double dSecondsSince1970)
        {
            bool bRes = false;

            try
            {
                string sValue;
                // bRes only reports whether the reuse period could be read; a later failure to
                // parse it or to insert the row is swallowed and the method still returns true.
                bRes = GetUserGlobalPropertyValue("Password reuse period", out sValue);
                if (bRes == true)
                {
                    // If the history has to be taken into account
                    bool bAddHistory = true;

                    // Get the password periode and convert it in digital value
                    long lPasswordReusePeriod = Convert.ToInt64(sValue);

                    // A period of zero or less means the age check is skipped and a history row is
                    // always added.
                    if (lPasswordReusePeriod > 0)
                    {
                        // Get the user password creation date in day since 1970
                        long lPasswordCreationDate = GetPasswordCreationDate(objUser);

                        // If we have accessed to the date and this still now or the next password change date
                        if ((lPasswordCreationDate > 0) && (lPasswordReusePeriod >= (DaysSince1970() - lPasswordCreationDate)))
                        {
                            bAddHistory = false;
                        }
                    }

                    // If the current password is new and not reused
                    if (bAddHistory == true)
                    {
                        // Create a command object
                        ADODB.Command ADOCommand = new ADODB.Command();
                        ADOCommand.ActiveConnection = Connection;
                        ADOCommand.CommandType = ADODB.CommandTypeEnum.adCmdText;

                        // Setup the parameters
                        ADODB.Parameter ADOParameter;
                        ADOParameter = ADOCommand.CreateParameter("UserIdIdParam", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 255, objUser.Id);
                        ADOCommand.Parameters.Append(ADOParameter);
                        ADOParameter = ADOCommand.CreateParameter("PasswordParam", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 255, sPassword);
                        ADOCommand.Parameters.Append(ADOParameter);
                        // The creation time is stored in seconds, unlike the day counts used in
                        // the check above.
                        ADOParameter = ADOCommand.CreateParameter("PasswordCreationDateParam", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 255, dSecondsSince1970);
                        ADOCommand.Parameters.Append(ADOParameter);

                        string sCmd = "INSERT INTO UserPasswordHistory ( UserIdId, Password, PasswordCreationDate ) ";
                        // A SELECT of parameter values without a FROM clause supplies the single
                        // row that the INSERT adds.
                        sCmd += "SELECT [UserIdIdParam] AS UserIdId, [PasswordParam] AS Password, [PasswordCreationDateParam] AS PasswordCreationDate;";

                        ADOCommand.CommandText = sCmd;

                        // Update the information
                        object records = 0;
                        ADOCommand.Execute(out records);
                    }
                }
            }
            catch
            {
            }

            return bRes;
        }

        public static string ConvertBoolToString(bool boolValue)
        {
            // Produces exactly "True" or "False", the strings that ConvertStringToBool and the
            // bool overload of GetUserGlobalPropertyValue accept.
            string sStrValue = "False";

            if (boolValue)
            {
                sStrValue = "True";
            }

            return sStrValue;
        }

        public static bool ConvertStringToBool(string sValue)
        {
            bool bBoolValue = false;

            // Surrounding spaces are trimmed and case is ignored, so " true " gives true; any
            // other text gives false, and a null argument throws on Trim.
            if (String.Compare(sValue.Trim(), "True", true) == 0)
            {
                bBoolValue = true;
            }

            return bBoolValue;
        }
    }
}
