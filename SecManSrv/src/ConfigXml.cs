/*
 * Keeps a set of service settings (a path string, two enabled flags with rates, and a
 * PreWindows2000 flag), loaded from an XML file under the common application data folder. The
 * constructor fixes the file path and default values. Callers then call Refresh repeatedly. If the
 * file is absent, Refresh writes a new one holding the current values. If the file exists, Refresh
 * parses it again only when its last-write time differs from the one it remembers. After a parse,
 * when the caller's flag is true, any expected element that is missing is appended with the
 * current value and the file is saved. The private Create helpers build those elements and are
 * shared by the new-file path and the repair path.
 */
using System;
using System.IO;
using System.Xml;



namespace SecManSrv
{
    /// <summary>
    /// Settings are exposed only through read-only properties, and after construction only Refresh
    /// changes them.
    /// </summary>
    internal class ConfigXml
    {
        #region Variables

            private Log m_objLog;
            private string m_sConfigXmlFilePath;
            /// <summary>
            /// Last-write time of the file as of the last parse, creation or save.
            /// DateTime.MinValue means the file has not been read yet, which Refresh uses to skip
            /// the "updated" log line on the first load.
            /// </summary>
            private DateTime m_dtConfigXmlLastWriteTimeUtc;
            private string m_sUjxPath;
            private bool m_boolAutoDeployEnabled;
            /// <summary>
            /// Rates are parsed as 64-bit integers and become 0 when their text cannot be
            /// converted.
            /// </summary>
            private long m_lAutoDeployRate;
            private bool m_boolActiveDirectoryEnabled;
            private long m_lActiveDirectoryRate;
            /// <summary>
            /// Unlike the other flags this one defaults to true, so a newly written PreWindows2000
            /// element holds "1" unless a file set it otherwise.
            /// </summary>
            private bool m_boolActiveDirectoryPreWindows2000;


        #endregion
        #region Properties

            public string UjxPath
            {
                get
                {
                    return m_sUjxPath;
                }
            }

            public bool AutoDeployEnabled
            {
                get
                {
                    return m_boolAutoDeployEnabled;
                }
            }

            public long AutoDeployRate
            {
                get
                {
                    return m_lAutoDeployRate;
                }
            }

            public bool ActiveDirectoryEnabled
            {
                get
                {
                    return m_boolActiveDirectoryEnabled;
                }
            }

            public long ActiveDirectoryRate
            {
                get
                {
                    return m_lActiveDirectoryRate;
                }
            }

            public bool ActiveDirectoryPreWindows2000
            {
                get
                {
                    return m_boolActiveDirectoryPreWindows2000;
                }
            }


        #endregion
        #region Public Methods

        /// <summary>
        /// The defaults set here are the values the properties return before the first successful
        /// Refresh. They are also the values written into a newly created file or into elements
        /// added during repair.
        /// </summary>
        public ConfigXml(Log objLog)
            {
                m_objLog = objLog;
                m_dtConfigXmlLastWriteTimeUtc = DateTime.MinValue;
                m_sUjxPath = "";
                m_boolAutoDeployEnabled = false;
                m_lAutoDeployRate = 0;
                m_boolActiveDirectoryEnabled = false;
                m_lActiveDirectoryRate = 0;
                m_boolActiveDirectoryPreWindows2000 = true;

                m_sConfigXmlFilePath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Evritor\\PAC\\Config.xml");
                // Creating the folder up front lets CreateConfigXml save into it without failing
                // on a missing directory.
                Directory.CreateDirectory(Path.GetDirectoryName(m_sConfigXmlFilePath));

            }

            // Returns true if settings have been updated
            public bool Refresh(bool boolCurrOk)
            {
                // The result starts as the caller's flag. When the file has to be created, it is
                // replaced by CreateConfigXml's result. Otherwise it is only ever lowered to false
                // by a failure, and an unchanged file returns the caller's flag untouched.
                bool boolReturn = boolCurrOk;


                // When there is no file, nothing is parsed; a new file is written from the current
                // in-memory values instead.
                if (!File.Exists(m_sConfigXmlFilePath))
                {
                    // Create default Config file
                    m_objLog.LogMsg("Creating \"" + m_sConfigXmlFilePath + "\"");
                    // The assignment inside the condition replaces the caller's flag with the
                    // creation result. The timestamp is stored only on success, so the next call
                    // does not parse the file that was just written.
                    if (boolReturn = CreateConfigXml())
                    {
                        m_dtConfigXmlLastWriteTimeUtc = File.GetLastWriteTimeUtc(m_sConfigXmlFilePath);
                    }
                }
                else
                {
                    DateTime dtLastWriteTimeUtc = File.GetLastWriteTimeUtc(m_sConfigXmlFilePath);
                    // Any difference in time triggers a parse, earlier as well as later, so
                    // restoring an older copy of the file still counts as a change.
                    if (m_dtConfigXmlLastWriteTimeUtc != dtLastWriteTimeUtc)
                    {

                        // Keep default values for missing nodes
                        m_sUjxPath = "";


                        // Only the path string is reset before parsing; the flags and rates keep
                        // their values. An element removed from the file therefore leaves its last
                        // loaded value in place. The update message is skipped on the first load
                        // because the stored time is still MinValue.
                        if (m_dtConfigXmlLastWriteTimeUtc != DateTime.MinValue)
                        {
                            m_objLog.LogMsg("Config.xml file has been updated on \"" + Environment.MachineName + "\"");
                        }
                        // The new time is stored before parsing, so a file that fails to parse is
                        // not tried again until it is written again.
                        m_dtConfigXmlLastWriteTimeUtc = dtLastWriteTimeUtc;


                        // Parse Config file
                        XmlDocument objDoc = new XmlDocument();

                        try
                        {
                            // Malformed XML or a read failure throws here and ends in the outer
                            // catch, which makes the result false.
                            objDoc.Load(m_sConfigXmlFilePath);

                            XmlNode objSMnode = objDoc.SelectSingleNode("/Config/SecManSrv/UjxPath");
                            if (objSMnode != null)
                            {
                                m_sUjxPath = objSMnode.InnerText.Trim();
                            }

                            XmlNode objSMnodeAD = objDoc.SelectSingleNode("/Config/SecManSrv/AutoDeploy/Enabled");
                            if (objSMnodeAD != null)
                            {
                                // The comparison is case-insensitive against "0", so only the
                                // trimmed text "0" disables the flag. Any other text enables it,
                                // including an empty element or "false": String.Compare("false",
                                // "0", true) is not 0, so the flag becomes true.
                                if (String.Compare(objSMnodeAD.InnerText.Trim(), "0", true) == 0)
                                {
                                    m_boolAutoDeployEnabled = false;
                                }
                                else
                                {
                                    m_boolAutoDeployEnabled = true;
                                }
                            }

                            XmlNode objSMnodeAR = objDoc.SelectSingleNode("/Config/SecManSrv/AutoDeploy/Rate");
                            if (objSMnodeAR != null)
                            {
                                try
                                {
                                    // Convert.ToInt64 throws on empty, non-numeric or out-of-range
                                    // text such as "5m" or "99999999999999999999", and the catch
                                    // stores 0. A signed value such as "-5" is accepted as -5.
                                    m_lAutoDeployRate = Convert.ToInt64(objSMnodeAR.InnerText.Trim());
                                }
                                catch
                                {
                                    m_lAutoDeployRate = 0;
                                }
                            }

                            XmlNode objSMnodeADE = objDoc.SelectSingleNode("/Config/SecManSrv/ActiveDirectory/Enabled");
                            if (objSMnodeADE != null)
                            {
                                if (String.Compare(objSMnodeADE.InnerText.Trim(), "0", true) == 0)
                                {
                                    m_boolActiveDirectoryEnabled = false;
                                }
                                else
                                {
                                    m_boolActiveDirectoryEnabled = true;
                                }
                            }

                            XmlNode objSMnodeADR = objDoc.SelectSingleNode("/Config/SecManSrv/ActiveDirectory/Rate");
                            if (objSMnodeADR != null)
                            {
                                try
                                {
                                    // The same conversion rule as the AutoDeploy rate: unreadable
                                    // text stores 0.
                                    m_lActiveDirectoryRate = Convert.ToInt64(objSMnodeADR.InnerText.Trim());
                                }
                                catch
                                {
                                    m_lActiveDirectoryRate = 0;
                                }
                            }

                            XmlNode objSMnodePreWin2000 = objDoc.SelectSingleNode("/Config/SecManSrv/ActiveDirectory/PreWindows2000");
                            if (objSMnodePreWin2000 != null)
                            {
                                try
                                {
                                    // The same "0" rule as the Enabled elements; any other text
                                    // keeps the default of true.
                                    if (String.Compare(objSMnodePreWin2000.InnerText.Trim(), "0", true) == 0)
                                    {
                                        m_boolActiveDirectoryPreWindows2000 = false;
                                    }
                                    else
                                    {
                                        m_boolActiveDirectoryPreWindows2000 = true;
                                    }
                                }
                                catch
                                {
                                    m_boolActiveDirectoryPreWindows2000 = true;
                                }
                            }


                            // Repair only runs when the result is still true. When the caller
                            // passes false, settings are still loaded but the file is left as it
                            // is.
                            if (boolReturn)
                            {
                                // Check mandatory xml elements exist

                                if ((objSMnode == null) || (objSMnodeAD == null) || (objSMnodeAR == null) || (objSMnodeADE == null) || (objSMnodeADR == null) || (objSMnodePreWin2000 == null))
                                {
                                    // In order to add missing nodes, config file must not be corrupted.

                                    // Config
                                    XmlNode objConfigNode = objDoc.SelectSingleNode("/Config");
                                    // Elements can only be added under an existing Config root. A
                                    // document whose root element has another name is reported as
                                    // corrupted, and the result becomes false.
                                    if (objConfigNode != null)
                                    {
                                        // /Config/SecManSrv subtree
                                        XmlNode objSMnodeSecManSrv = objDoc.SelectSingleNode("/Config/SecManSrv");
                                        // When the SecManSrv container is absent, every child
                                        // below it is also absent. The container is created first
                                        // so that the later subtrees have a parent.
                                        if (objSMnodeSecManSrv == null)
                                        {
                                            objSMnodeSecManSrv = objDoc.CreateNode(XmlNodeType.Element, "SecManSrv", null);
                                            objConfigNode.AppendChild(objSMnodeSecManSrv);
                                        }
                                        if (objSMnode == null)
                                        {
                                            CreateUjxPath(objDoc, objSMnodeSecManSrv);
                                        }

                                        // /Config/SecManSrv/AutoDeploy subtree
                                        XmlNode objSMnodeSMAutoDep = objDoc.SelectSingleNode("/Config/SecManSrv/AutoDeploy");
                                        if (objSMnodeSMAutoDep == null)
                                        {
                                            // The new container is returned so the missing Enabled
                                            // and Rate elements below are added inside it rather
                                            // than inside an unrelated node.
                                            objSMnodeSMAutoDep = CreateAutoDeploy(objDoc, objSMnodeSecManSrv);
                                        }
                                        if (objSMnodeAD == null)
                                        {
                                            // The value written is the current field: the
                                            // constructor default, or the value from an earlier
                                            // load when the element has since been removed.
                                            CreateEnabled(objDoc, objSMnodeSMAutoDep, m_boolAutoDeployEnabled);
                                        }
                                        if (objSMnodeAR == null)
                                        {
                                            CreateRate(objDoc, objSMnodeSMAutoDep, m_lAutoDeployRate);
                                        }

                                        // /Config/SecManSrv/ActiveDirectory subtree
                                        XmlNode objSMnodeSMActDir = objDoc.SelectSingleNode("/Config/SecManSrv/ActiveDirectory");
                                        if (objSMnodeSMActDir == null)
                                        {
                                            objSMnodeSMActDir = CreateActiveDirectory(objDoc, objSMnodeSecManSrv);
                                        }
                                        if (objSMnodeADE == null)
                                        {
                                            CreateEnabled(objDoc, objSMnodeSMActDir, m_boolActiveDirectoryEnabled);
                                        }
                                        if (objSMnodeADR == null)
                                        {
                                            CreateRate(objDoc, objSMnodeSMActDir, m_lActiveDirectoryRate);
                                        }
                                        if (objSMnodePreWin2000 == null)
                                        {
                                            CreatePreWindows2000(objDoc, objSMnodeSMActDir, m_boolActiveDirectoryPreWindows2000);
                                        }

                                        // Save file with new nodes
                                        objDoc.Save(m_sConfigXmlFilePath);
                                        // The time is read again after saving, so this method's
                                        // own write is not taken for an outside change on the next
                                        // call.
                                        m_dtConfigXmlLastWriteTimeUtc = File.GetLastWriteTimeUtc(m_sConfigXmlFilePath);


                                    }
                                    else
                                    {
                                        boolReturn = false;
                                        m_objLog.LogMsg("EXCEPTION: \"Config.xml\" is corrupted");
                                    }
                                }
                            }
                        }
                        catch (Exception exc)
                        {
                            // Load, parse and save errors are logged and make the result false.
                            // Fields assigned before the failure keep their new values.
                            boolReturn = false;
                            m_objLog.LogMsg("EXCEPTION: Failed to open \"Config.xml\" - " + exc.Message);
                        }

                    }
                }


                return boolReturn;
            }


        #endregion
        #region Private Methods

            // Creates default <UjxPath> element in /Config/SecManSrv
            private void CreateUjxPath(XmlDocument objDoc, XmlNode xnParent)
            {
                XmlElement xeUjxPath = objDoc.CreateElement("UjxPath");
                // During repair this is always the empty string, because Refresh resets the path
                // before parsing and the element was missing. When a file is created, it is the
                // last loaded path or the constructor's empty default.
                xeUjxPath.InnerText = m_sUjxPath;
                xnParent.AppendChild(xeUjxPath);
            }

            // Creates default <AutoDeploy> element in /Config/SecManSrv
            private XmlElement CreateAutoDeploy(XmlDocument objDoc, XmlNode xnParent)
            {
                XmlElement xeAutoDeploy = objDoc.CreateElement("AutoDeploy");
                xnParent.AppendChild(xeAutoDeploy);
                // The element is returned so callers can append its Enabled and Rate children.
                return xeAutoDeploy;
            }

            // Creates default <ActiveDirectory> element in /Config/SecManSrv
            private XmlElement CreateActiveDirectory(XmlDocument objDoc, XmlNode xnParent)
            {
                XmlElement xeActiveDirectory = objDoc.CreateElement("ActiveDirectory");
                xnParent.AppendChild(xeActiveDirectory);
                return xeActiveDirectory;
            }

            // Creates default <Enabled> element in /Config/SecManSrv/AutoDeploy
            //              or /Config/SecManSrv/ActiveDirectory
            private void CreateEnabled(XmlDocument objDoc, XmlNode xnParent, bool boolVal)
            {
                XmlElement xeEnabled = objDoc.CreateElement("Enabled");
                // Writes "1" or "0", which Refresh reads back through its "0" comparison to the
                // same boolean.
                xeEnabled.InnerText = boolVal ? "1" : "0";
                xnParent.AppendChild(xeEnabled);
            }

            // Creates default <Rate> element in /Config/SecManSrv/AutoDeploy
            //              or /Config/SecManSrv/ActiveDirectory
            private void CreateRate(XmlDocument objDoc, XmlNode xnParent, Int64 lVal)
            {
                XmlElement xeRate = objDoc.CreateElement("Rate");
                // The number is written as plain digits, for example 0 becomes "0", which
                // Convert.ToInt64 in Refresh parses back.
                xeRate.InnerText = lVal.ToString();
                xnParent.AppendChild(xeRate);
            }

            // Creates default <PreWindows2000> element in /Config/SecManSrv/ActiveDirectory
            private void CreatePreWindows2000(XmlDocument objDoc, XmlNode xnParent, bool boolVal)
            {
                XmlElement xePreWindows2000 = objDoc.CreateElement("PreWindows2000");
                xePreWindows2000.InnerText = boolVal ? "1" : "0";
                xnParent.AppendChild(xePreWindows2000);
            }

            // Create empty Config.xml
            private bool CreateConfigXml()
            {
                // Returns true only after the whole default document has been saved. Any exception
                // is logged and returns false.
                bool boolReturn = false;

                try
                {
                    // Create new document
                    XmlDocument objDoc = new XmlDocument();
                    XmlDeclaration xmldecl = objDoc.CreateXmlDeclaration("1.0", "utf-8", null);
                    XmlElement xeRoot = objDoc.CreateElement("Config");
                    // The document is still empty, so DocumentElement is null and InsertBefore
                    // places the declaration at the end, which makes it the first node. The root
                    // is then appended after it.
                    objDoc.InsertBefore(xmldecl, objDoc.DocumentElement);
                    objDoc.AppendChild(xeRoot);



                    // Create nodes and elements
                    XmlElement xeSecManSrv = objDoc.CreateElement("SecManSrv");
                    xeRoot.AppendChild(xeSecManSrv);

                    // SecManSrv
                    CreateUjxPath(objDoc, xeSecManSrv);

                    // AutoDeploy
                    XmlNode xeAutoDeploy = CreateAutoDeploy(objDoc, xeSecManSrv);
                    CreateEnabled(objDoc, xeAutoDeploy, m_boolAutoDeployEnabled);
                    CreateRate(objDoc, xeAutoDeploy, m_lAutoDeployRate);

                    // ActiveDirectory
                    XmlNode xeActiveDirectory = CreateActiveDirectory(objDoc, xeSecManSrv);
                    CreateEnabled(objDoc, xeActiveDirectory, m_boolActiveDirectoryEnabled);
                    CreateRate(objDoc, xeActiveDirectory, m_lActiveDirectoryRate);
                    CreatePreWindows2000(objDoc, xeActiveDirectory, m_boolActiveDirectoryPreWindows2000);

                    // Save file
                    objDoc.Save(m_sConfigXmlFilePath);

                    // Set only after Save returns, so a failed write never reports success.
                    boolReturn = true;
                }
                catch (Exception exc)
                {
                    boolReturn = false;
                    m_objLog.LogMsg("EXCEPTION: Failed to create \"Config.xml\" - " + exc.Message);
                }

                return boolReturn;
            }



        #endregion




    }
}
