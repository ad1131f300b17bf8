/*
 * Reads user data from the database through parameterised ADO commands. It maps a login name to
 * its numeric id, loads one user's property rows into a User object and decrypts its passwords,
 * and works out how many days remain before the current password expires. GetPasswordExpiresIn
 * depends on a User already filled by GetUser, because the password history is matched by
 * decrypting each entry and comparing it with objUser.Password under objUser.UserId. Errors become
 * default results: 0 for ids and dates, and null for a user.
 */
using ADODB;
using System;
using System.Text;

namespace SecManSrv
{
    partial class SecManDb
    {
        /// <summary>
        /// Returns 0 when no row matches, when the Id field is null, or when any exception is
        /// thrown, so callers cannot tell these cases apart; exceptions are logged together with
        /// the requested user id.
        /// </summary>
        public Int64 GetUserIdId(string sUserId)
        {
            Int64 iReturn = 0;

            try
            {
                ADODB._Command objCommand = new ADODB.Command();
                objCommand.ActiveConnection = this.Connection;
                objCommand.CommandType = ADODB.CommandTypeEnum.adCmdText;

                // The login name is passed as a command parameter instead of being joined into the
                // SQL text.
                objCommand.Parameters.Append(objCommand.CreateParameter("UserIdParam", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 255, sUserId));

                string sSql = "SELECT UserIds.Id FROM UserIds WHERE UserIds.UserId = [UserIdParam];";

                objCommand.CommandText = sSql;
                dynamic recordsAffected = 0;
                // Passing Type.Missing for the parameters argument makes ADO use the Parameters
                // collection appended above.
                ADODB.Recordset objRecordset = objCommand.Execute(out recordsAffected, Type.Missing, - 1);

                // MoveFirst is only called on a non-empty recordset, because moving on an empty
                // one raises an error.
                if (!objRecordset.BOF && !objRecordset.EOF)
                {
                    objRecordset.MoveFirst();
                }

                // Only the first row is read, so if the same UserId is stored twice, the first
                // row's Id wins.
                if (!objRecordset.EOF)
                {
                    if (DBNull.Value.Equals(objRecordset.Fields[0].Value))
                    {
                        ;
                    }
                    else
                    {
                        // The dynamic field value is converted to Int64 at run time; a value that
                        // cannot convert throws, is logged, and leaves the result at 0.
                        iReturn = objRecordset.Fields[0].Value;
                    }
                }
                objRecordset.Close();
            }
            catch (Exception ex)
            {
                this.m_objLog.LogMsg("EXCEPTION GetUserIdId UserId: " + sUserId + ": " + ex.Message);
            }

            return iReturn;
        }

        /// <summary>
        /// Builds a User for the given id from its property rows and returns null if anything
        /// throws. If there are no property rows, the User is returned with only the values the
        /// constructor sets, apart from the decrypted password fields.
        /// </summary>
        public User GetUser(Int64 lUserIdId)
        {
            User objUser = new User(lUserIdId);
            ADODB.Recordset objRecordset = null;

            try
            {
                ADODB.Command objCommand = new ADODB.Command();
                objCommand.ActiveConnection = this.Connection;
                objCommand.CommandType = ADODB.CommandTypeEnum.adCmdText;

                objCommand.Parameters.Append(objCommand.CreateParameter("UserIdIdParam", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 255, lUserIdId));

                // Each joined row carries one property value for the user, and the property's Name
                // column from qSMPropertyDefs identifies which User field it fills.
                string sSql = "SELECT qSMPropertyDefs.*, UserProperties.Value, UserProperties.UpdateTime, UserProperties.UserIdId ";
                sSql += "FROM qSMPropertyDefs INNER JOIN UserProperties ON qSMPropertyDefs.Id = UserProperties.PropertyDefId ";
                sSql += "WHERE(((UserProperties.UserIdId) =[UserIdIdParam]));";

                objCommand.CommandText = sSql;
                dynamic recordsAffected = 0;
                objRecordset = objCommand.Execute(out recordsAffected, Type.Missing, -1);

                if (!objRecordset.BOF && !objRecordset.EOF)
                {
                    objRecordset.MoveFirst();
                }

                while (!objRecordset.EOF)
                {
                    // Rows with a null Value or Name are skipped, so that field keeps the User's
                    // default value.
                    if (!DBNull.Value.Equals(objRecordset.Fields["Value"].Value) && !DBNull.Value.Equals(objRecordset.Fields["Name"].Value))
                    {
                        string sValue = objRecordset.Fields["Value"].Value.ToString().Trim();
                        string sPropName = objRecordset.Fields["Name"].Value.ToString().Trim();
                        // Names are matched exactly, including case, after trimming. Unknown names
                        // are ignored, and if a name appears on several rows, the last row read
                        // wins.
                        switch (sPropName)
                        {
                            case "User Id":
                                objUser.UserId = sValue;
                                break;
                            case "Password":
                                objUser.EncryptedPassword = sValue;
                                break;
                            case "Change password":
                                objUser.ChangePassword = ConvertStringToBool(sValue);
                                break;
                            case "Password expiry":
                                // A value that is not numeric makes Convert.ToInt64 throw, and
                                // GetUser then returns null instead of a partly filled user.
                                objUser.PasswordExpiry = Convert.ToInt64(sValue);
                                break;
                            case "Remote User Id":
                                objUser.RemoteUserId = sValue;
                                break;
                            case "Remote password":
                                objUser.EncryptedRemotePassword = sValue;
                                break;
                            case "FullName":
                                objUser.FullName = sValue;
                                break;
                            case "System":
                                objUser.System = ConvertStringToBool(sValue);
                                break;
                            case "Retired":
                                objUser.Retired = ConvertStringToBool(sValue);
                                break;
                            case "Enabled":
                                objUser.Enabled = ConvertStringToBool(sValue);
                                break;
                            case "Locked out":
                                objUser.LockedOut = ConvertStringToBool(sValue);
                                break;
                            case "Reason":
                                objUser.Reason = sValue;
                                break;
                            case "Login attempts":
                                objUser.LoginAttempts = Convert.ToInt64(sValue);
                                break;
                            case "Domain":
                                objUser.Domain = sValue;
                                break;
                            default:
                                break;
                        }
                    }

                    objRecordset.MoveNext();
                }
                objRecordset.Close();
                // Decryption waits until every row has been read because it needs UserId, and the
                // "User Id" row can come in any position.
                objUser.Password = DecryptPassword(objUser.UserId, objUser.EncryptedPassword);
                objUser.RemotePassword = DecryptPassword(objUser.UserId, objUser.EncryptedRemotePassword);
            }
            catch (Exception e)
            {
                m_objLog.LogMsg("EXCEPTION GetUser: " + e.Message);
                // State 0 means the recordset is closed, so Close is only called on one that is
                // still open.
                if (objRecordset != null && objRecordset.State != 0)
                    objRecordset.Close();
                objUser = null;
            }

            return objUser;
        }

        /// <summary>
        /// The native call writes into a buffer with room for 255 characters and returns the length
        /// it produced; only that many characters are returned, and a negative length makes
        /// ToString throw.
        /// </summary>
        private string DecryptPassword(string sUserId, string sEncryptedPassword)
        {
            StringBuilder sbDecryptedPassword = new StringBuilder(255);
            int iRet = smd_DecryptPassword(sUserId, sEncryptedPassword, sbDecryptedPassword, 255);
            return sbDecryptedPassword.ToString(0, iRet);
        }

        /// <summary>
        /// Returns the creation date of the newest history entry whose decrypted value equals
        /// objUser.Password. It returns 0 if there is no match or if anything fails, and errors are
        /// swallowed without logging.
        /// </summary>
        private long GetPasswordCreationDate(User objUser)
        {
            long iReturn = 0;

            try
            {
                ADODB.Command objCommand = new ADODB.Command();
                objCommand.ActiveConnection = this.Connection;
                objCommand.CommandType = ADODB.CommandTypeEnum.adCmdText;

                objCommand.Parameters.Append(objCommand.CreateParameter("UserIdIdParam", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 255, objUser.Id));

                string sSql = "SELECT UserPasswordHistory.PasswordCreationDate, UserPasswordHistory.Password ";
                sSql += "From UserPasswordHistory ";
                sSql += "Where ((UserPasswordHistory.UserIdId) = [UserIdIdParam]) ";
                // Newest first, so if a password was reused, its most recent creation date is the
                // one found.
                sSql += "ORDER BY UserPasswordHistory.PasswordCreationDate DESC;";

                objCommand.CommandText = sSql;
                dynamic recordsAffected = 0;
                ADODB.Recordset objRecordset = objCommand.Execute(out recordsAffected, Type.Missing, -1);

                if (!objRecordset.BOF && !objRecordset.EOF)
                {
                    objRecordset.MoveFirst();
                }

                while (!objRecordset.EOF)
                {
                    if (!DBNull.Value.Equals(objRecordset.Fields["Password"].Value))
                    {
                        // Each history entry is decrypted with the same UserId as the current
                        // password, so the comparison is between plain-text passwords.
                        if (DecryptPassword(objUser.UserId, objRecordset.Fields["Password"].Value) == objUser.Password)
                        { 
                            //Value found, return it
                            iReturn = objRecordset.Fields["PasswordCreationDate"].Value;
                            break;
                        }
                    }

                    objRecordset.MoveNext();
                }

                objRecordset.Close();
            }
            catch
            {
            }

            return iReturn;
        }

        /// <summary>
        /// Returns -1 when PasswordExpiry is 0, meaning no expiry. Otherwise it returns the days
        /// left, or -2 once the password's age is greater than PasswordExpiry. For example, with an
        /// expiry of 90, a creation date of 19000 and a DaysSince1970 result of 19030, the age is
        /// 30 and the result is 60. An age exactly equal to the expiry returns 0.
        /// </summary>
        public long GetPasswordExpiresIn(User objUser, string sPassword)
        {
            long lReturn = -2;

            if (objUser.PasswordExpiry == 0)
            {
                lReturn = -1;
            }
            else
            {
                Int64 iDaysSince1970 = DaysSince1970();
                Int64 iPasswordCreationDate = GetPasswordCreationDate(objUser);
                // The two values are subtracted directly, so history dates must use the same day
                // count as DaysSince1970. A creation date of 0, when no entry was found, makes the
                // age the full day count, which normally gives -2.
                Int64 iPasswordAge = iDaysSince1970 - iPasswordCreationDate;

                if (iPasswordAge <= objUser.PasswordExpiry)
                {
                    lReturn = objUser.PasswordExpiry - iPasswordAge;
                }
                else
                {
                    lReturn = -2;
                }
            }

            return lReturn;
        }
    }
}
