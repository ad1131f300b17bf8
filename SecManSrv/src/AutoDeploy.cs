/*
 * Runs automatic deployment from a master security database to the configured security items. Each
 * item is handled by its type, either through a managed SecManSecManDb or through one of four
 * native libraries called via P/Invoke. Update is the entry point: it fetches the current item
 * list, reports items that disappeared since the last call, loads each needed library once, then
 * reads revisions, reconciles operational changes and downloads the master configuration to
 * eligible non-master items, in that order. A continue flag kept per item type and name lets a
 * negative load, revision or reconcile result stop that item's later steps. Load flags and the
 * item cache persist between Update calls until Unload releases the libraries.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Text;


namespace SecManSrv
{
	class AutoDeploy
	{
		private Log m_objLog;
		private AuditTrail m_objAuditTrail;
		/// <summary>
		/// Master database: it supplies the item list, the connection, the database path and the
		/// configuration revisions, provides the lock callbacks handed to the native libraries, and
		/// receives the DeployedRevision update.
		/// </summary>
		private SecManDb m_objMstSecManDb;
		/// <summary>
		/// The item list seen by the previous Update call, used to detect items that have since
		/// been removed. It starts empty, so the first Update reports no removals.
		/// </summary>
		private SecurityItems m_objExistingSecurityItems = new SecurityItems();

		/// <summary>
		/// The native side passes a pointer to a native VARIANT, which AuditTrailLogMessage
		/// converts back to a string.
		/// </summary>
		public delegate void		CallbackFuncAuditTrailLogMessage(System.IntPtr vMsg);
		/// <summary>
		/// Holding the callback delegates in fields keeps them from being garbage collected while
		/// this object lives, which matters if a native library keeps the function pointers after
		/// its load call returns.
		/// </summary>
		private CallbackFuncAuditTrailLogMessage m_cbAuditTrailMessage;
		public delegate void		CallbackFuncAuditTrailNewTransaction();
		private CallbackFuncAuditTrailNewTransaction m_cbAuditTrailNewTransaction;

		/// <summary>
		/// Bound in the constructor to the master database's GetLock, so native code takes locks
		/// through the same object the managed code uses.
		/// </summary>
		public delegate bool		CallbackFuncGetLock(System.IntPtr vLockName, int iTimeout);
		private CallbackFuncGetLock m_cbGetLock;
		public delegate bool		CallbackFuncReleaseLock(System.IntPtr vLockName);
		private CallbackFuncReleaseLock m_cbReleaseLock;

		/// <summary>
		/// Created lazily in Update by the first eligible item of one of the three managed types,
		/// and then shared by all items of those types. Unload drops it.
		/// </summary>
		private SecManSecManDb m_objSecManSecManDb;

		/// <summary>
		/// Set only after the matching native load call returns a non-negative result. They stop
		/// the library from being loaded again on later Update calls, and each case in the later
		/// passes checks them before calling that library.
		/// </summary>
		private bool boolT800Loaded;
		/// <summary>
		/// Shared by the "5000 Series Instrument" and "6000 Series Instrument" types, which both
		/// use SecMan5000.dll.
		/// </summary>
		private bool bool5000Loaded;
		private bool boolVersadacLoaded;
		private bool boolWinDomLoaded;

		/// <summary>
		/// Continue flags keyed first by item type and then by item name. Two items with the same
		/// name but different types therefore have separate flags.
		/// </summary>
		private Dictionary<string, Dictionary<string, bool>> m_dicContinueDeployment = new Dictionary<string, Dictionary<string, bool>>();
		
		//---------------------------------------------------------------------------------------------------------
		public AutoDeploy(Log objLog, AuditTrail objAuditTrail, SecManDb objMstSecManDb)
		{
			m_objLog = objLog;
			m_objAuditTrail = objAuditTrail;
			m_objMstSecManDb = objMstSecManDb;

			// The audit-trail and lock delegates are bound to the specific instances passed in
			// here. Native libraries loaded later act on these same objects.
			m_cbAuditTrailNewTransaction = new CallbackFuncAuditTrailNewTransaction(m_objAuditTrail.NewTransaction);
			m_cbAuditTrailMessage = new CallbackFuncAuditTrailLogMessage(AuditTrailLogMessage);

			m_cbGetLock = new CallbackFuncGetLock(m_objMstSecManDb.GetLock);
			m_cbReleaseLock = new CallbackFuncReleaseLock(m_objMstSecManDb.ReleaseLock);
		}
		//---------------------------------------------------------------------------------------------------------
		//---------------------------------------------------------------------------------------------------------
		//Helper functions to manage security item log messages

		private void ClearLastLogMsg(int iId)
		{
			// Both helpers tag messages with the fixed source "AutDep" and the item Id. Update
			// opens a new audit-trail transaction only when LogNewMsg returns true.
			m_objLog.ClearLastMsg("AutDep", iId);
		}
		private bool LogNewMsg(int iId, string sMsg)
		{
			return m_objLog.LogNewMsg("AutDep", iId, sMsg);
		}

		//---------------------------------------------------------------------------------------------------------
		//---------------------------------------------------------------------------------------------------------
		//SecManDb Wrappers
		[DllImport("SecManT800.dll")]
		static extern Int32 T800_LoadSecManDb(string sSecManDbPath, ADODB.Connection cnSecManDb, 
											  CallbackFuncAuditTrailNewTransaction AuditTrailNewTransactionFunc,
											  CallbackFuncAuditTrailLogMessage AuditTrailLogMessageFunc,
											  CallbackFuncGetLock GetLockFunc,
											  CallbackFuncReleaseLock ReleaseLockFunc);
		/// <summary>
		/// All four native libraries expose the same six entry points. Update treats a negative
		/// return from any of them as a failure and passes that code to the matching GetResultText.
		/// </summary>
		[DllImport("SecManT800.dll")]
		static extern Int32 T800_UnLoadSecManDb();
		/// <summary>
		/// Update always passes empty strings for all four sign and authorise credentials.
		/// </summary>
		[DllImport("SecManT800.dll")]
		static extern Int32 T800_Download(Int32 iSecurityItemId,
											string sSignUserId, string sSignPassword,
											string sAuthoriseUserId, string sAuthorisePassword);
		/// <summary>
		/// Fills both revisions through out parameters. Update reads them only when the return code
		/// is non-negative.
		/// </summary>
		[DllImport("SecManT800.dll")]
		static extern Int32 T800_GetRevision(Int32 iSecurityItemId, out Int32 iConfigurationRevision, out Int32 iOperationalRevision);
		[DllImport("SecManT800.dll")]
		static extern Int32 T800_Reconcile(Int32 iSecurityItemId);
		/// <summary>
		/// Writes text for an error code into the caller's buffer. The return value is used as the
		/// number of characters to take from the buffer.
		/// </summary>
		[DllImport("SecManT800.dll")]
		static extern Int32 T800_GetResultText(Int32 iErr, StringBuilder sBuf, Int32 iBufLen);
		//---------------------------------------------------------------------------------------------------------
		[DllImport("SecMan5000.dll")]
		static extern Int32 s5000_LoadSecManDb(string sSecManDbPath, ADODB.Connection cnSecManDb, 
											   CallbackFuncAuditTrailNewTransaction AuditTrailNewTransactionFunc,
											   CallbackFuncAuditTrailLogMessage AuditTrailLogMessageFunc,
											   CallbackFuncGetLock GetLockFunc,
											   CallbackFuncReleaseLock ReleaseLockFunc);
		[DllImport("SecMan5000.dll")]
		static extern Int32 s5000_UnLoadSecManDb();
		[DllImport("SecMan5000.dll")]
		static extern Int32 s5000_Download(Int32 iSecurityItemId,
											string sSignUserId, string sSignPassword,
											string sAuthoriseUserId, string sAuthorisePassword);
		[DllImport("SecMan5000.dll")]
		static extern Int32 s5000_GetRevision(Int32 iSecurityItemId, out Int32 iConfigurationRevision, out Int32 iOperationalRevision);
		[DllImport("SecMan5000.dll")]
		static extern Int32 s5000_Reconcile(Int32 iSecurityItemId);
		[DllImport("SecMan5000.dll")]
		static extern Int32 s5000_GetResultText(Int32 iErr, StringBuilder sBuf, Int32 iBufLen);
		//---------------------------------------------------------------------------------------------------------
		[DllImport("SecManVersadac.dll")]
		static extern Int32 versadac_LoadSecManDb(string sSecManDbPath, ADODB.Connection cnSecManDb, 
												  CallbackFuncAuditTrailNewTransaction AuditTrailNewTransactionFunc,
												  CallbackFuncAuditTrailLogMessage AuditTrailLogMessageFunc,
												  CallbackFuncGetLock GetLockFunc,
												  CallbackFuncReleaseLock ReleaseLockFunc);
		[DllImport("SecManVersadac.dll")]
		static extern Int32 versadac_UnLoadSecManDb();
		[DllImport("SecManVersadac.dll")]
		static extern Int32 versadac_Download(Int32 iSecurityItemId,
											string sSignUserId, string sSignPassword,
											string sAuthoriseUserId, string sAuthorisePassword);
		[DllImport("SecManVersadac.dll")]
		static extern Int32 versadac_GetRevision(Int32 iSecurityItemId, out Int32 iConfigurationRevision, out Int32 iOperationalRevision);
		[DllImport("SecManVersadac.dll")]
		static extern Int32 versadac_Reconcile(Int32 iSecurityItemId);
		[DllImport("SecManVersadac.dll")]
		static extern Int32 versadac_GetResultText(Int32 iErr, StringBuilder sBuf, Int32 iBufLen);
		//---------------------------------------------------------------------------------------------------------
		[DllImport("SecManWinDom.dll")]
		static extern Int32 WinDom_LoadSecManDb(string sSecManDbPath, ADODB.Connection cnSecManDb, 
												CallbackFuncAuditTrailNewTransaction AuditTrailNewTransactionFunc,
												CallbackFuncAuditTrailLogMessage AuditTrailLogMessageFunc,
												CallbackFuncGetLock GetLockFunc,
												CallbackFuncReleaseLock ReleaseLockFunc);
		[DllImport("SecManWinDom.dll")]
		static extern Int32 WinDom_UnLoadSecManDb();
		[DllImport("SecManWinDom.dll")]
		static extern Int32 WinDom_Download(Int32 iSecurityItemId,
											string sSignUserId, string sSignPassword,
											string sAuthoriseUserId, string sAuthorisePassword);
		[DllImport("SecManWinDom.dll")]
		static extern Int32 WinDom_GetRevision(Int32 iSecurityItemId, out Int32 iConfigurationRevision, out Int32 iOperationalRevision);
		[DllImport("SecManWinDom.dll")]
		static extern Int32 WinDom_Reconcile(Int32 iSecurityItemId);
		[DllImport("SecManWinDom.dll")]
		static extern Int32 WinDom_GetResultText(Int32 iErr, StringBuilder sBuf, Int32 iBufLen);
		//---------------------------------------------------------------------------------------------------------
		//---------------------------------------------------------------------------------------------------------
		public void AuditTrailLogMessage(System.IntPtr vMsg)
		{
			// The pointer is read as a native VARIANT and the resulting object is cast to string.
			// The same text goes both to the audit trail and to the general log.
			String sMsg = (string)System.Runtime.InteropServices.Marshal.GetObjectForNativeVariant(vMsg);
			m_objAuditTrail.LogMessage(sMsg);
			m_objLog.LogMsg(sMsg);
		}
		//---------------------------------------------------------------------------------------------------------
		public void Unload()
		{
			// Dropping the reference lets the next Update build a new SecManSecManDb.
			if (m_objSecManSecManDb != null)
			{
				m_objSecManSecManDb = null;
			}
		
			// Each library is unloaded only if its flag shows it was loaded. Clearing the flag
			// makes the next Update load it again.
			if (boolT800Loaded == true)
			{
				T800_UnLoadSecManDb();
				boolT800Loaded = false;
			}
			if (bool5000Loaded == true)
			{
				s5000_UnLoadSecManDb();
				bool5000Loaded = false;
			}
			if (boolVersadacLoaded == true)
			{
				versadac_UnLoadSecManDb();
				boolVersadacLoaded = false;
			}
			if (boolWinDomLoaded == true)
			{
				WinDom_UnLoadSecManDb();
				boolWinDomLoaded = false;
			}
		}		
		//---------------------------------------------------------------------------------------------------------
		public Boolean Update()
		{
			// Becomes true as soon as any item needs a download in this call, whether or not that
			// download then succeeds.
			Boolean RetVal = false;
			String sMsg = "";
			try
			{
			
				//Unload any security item DLLs that are no longer configured
				SecurityItems objSecurityItems = m_objMstSecManDb.GetSecurityItems();
				// If GetSecurityItems returns null, every pass is skipped, the cache is not
				// replaced and Update returns false.
				if (objSecurityItems != null)
				{
					// Every item whose Id is still configured is removed from the cached list, so
					// what remains are items that have disappeared. The new list then becomes the
					// cache, as the same object, so revision and IsMaster values written later in
					// this call stay in it.
					for (Int32 iExistingIndex = 0; iExistingIndex < objSecurityItems.Count; iExistingIndex++)
					{
						SecurityItem objSecurityItem = objSecurityItems.Get(iExistingIndex);

						for (Int32 iIndex = 0; iIndex < m_objExistingSecurityItems.Count; iIndex++)
						{
							SecurityItem objExistingSecurityItem = m_objExistingSecurityItems.Get(iIndex);
							if (objSecurityItem.Id == objExistingSecurityItem.Id)
							{
								// The post-decrement steps back one place so the element that
								// slides into this index is not skipped. Example: with a cache of
								// Ids [1, 2, 2] and a new Id of 2, index 1 is removed, the loop
								// returns to index 1 and removes the second 2 too, leaving [1].
								m_objExistingSecurityItems.Remove(iIndex--);
							}
						}
					}
					//Remaining existing security items are those that have been deleted
					for (Int32 iIndex = 0; iIndex < m_objExistingSecurityItems.Count; iIndex++)
					{
						SecurityItem objSecurityItem = m_objExistingSecurityItems.Get(iIndex);
						// Removed items have their last stored message cleared and a "no longer
						// configured" line written to the general log. Nothing is unloaded here.
						ClearLastLogMsg(objSecurityItem.Id);
						m_objLog.LogMsg("Security item " + objSecurityItem.Name + " no longer configured");
					}
					//Cache this security items collection for the next time
					m_objExistingSecurityItems = objSecurityItems;
				}

				//Load any new security item DLLs
				if (objSecurityItems != null)
				{
				
					// Carries the return code of the current step. A value below zero is the
					// failure signal that clears an item's continue flag.
					int iResult = 0;
					for (Int32 iIndex = 0; iIndex < objSecurityItems.Count; iIndex++)
					{
						SecurityItem objSecurityItem = objSecurityItems.Get(iIndex);
						// Only enabled items that are deployable from this computer take part in
						// this or any later pass. Master items are still included here, so their
						// library gets loaded too.
						if (objSecurityItem.Enabled == true && 
							objSecurityItem.DeployableFromThisComputer == true)
						{
							// Each Update resets the flag to true before loading, so an item that
							// failed on an earlier call is tried again now.
							SetContinueDeployment(objSecurityItem.Type, objSecurityItem.Name, true);
							sMsg = "";
							iResult = 0;
							try
							{
								switch (objSecurityItem.Type)
								{
									case "Evritor Suite Pc":
									case "Review S/W":
									case "QuickChart S/W":
										// One instance serves all three managed types, so the
										// first eligible item creates it and later items reuse it.
										if (m_objSecManSecManDb == null)
										{
											m_objSecManSecManDb = new SecManSecManDb(m_objLog, 
																					 m_objAuditTrail,
																					 m_objMstSecManDb);
										}
										break;
									case "T800 / Eycon":
										// A library is loaded once per family. A later item of a
										// type that is already loaded skips the call, keeping
										// iResult at 0 and its flag set.
										if (boolT800Loaded == false)
										{
											iResult = T800_LoadSecManDb(m_objMstSecManDb.SecManDbUjxPath, 
																			m_objMstSecManDb.Connection,
																			m_cbAuditTrailNewTransaction,
																			m_cbAuditTrailMessage,
																			m_cbGetLock,
																			m_cbReleaseLock);
											// On failure the loaded flag stays false, so the next
											// item of the same family tries the load again in this
											// same pass.
											if(iResult >= 0)
											{
												boolT800Loaded = true;
											}
											else
											{
												sMsg = "Failed to load SecManT800.DLL for security item " + objSecurityItem.Name + ": " + GetT800ResultText(iResult);
											}
										}
										break;
									// Both instrument series share one native library and one
									// loaded flag.
									case "5000 Series Instrument":
									case "6000 Series Instrument":
										if (bool5000Loaded == false)
										{
											iResult = s5000_LoadSecManDb(m_objMstSecManDb.SecManDbUjxPath, 
																	m_objMstSecManDb.Connection,
																	m_cbAuditTrailNewTransaction,
																	m_cbAuditTrailMessage,
																	m_cbGetLock,
																	m_cbReleaseLock);
											if(iResult >= 0)
											{
												bool5000Loaded = true;
											}
											else
											{
												sMsg = "Failed to load SecMan5000.DLL for security item " + objSecurityItem.Name + ": " + Get5000ResultText(iResult);
											}
										}
										break;
									case "versadac":
										if (boolVersadacLoaded == false)
										{
											iResult = versadac_LoadSecManDb(m_objMstSecManDb.SecManDbUjxPath, 
																	m_objMstSecManDb.Connection,
																	m_cbAuditTrailNewTransaction,
																	m_cbAuditTrailMessage,
																	m_cbGetLock,
																	m_cbReleaseLock);
											if(iResult >= 0)
											{
												boolVersadacLoaded = true;
											}
											else
											{
												sMsg = "Failed to load SecManVersadac.DLL for security item " + objSecurityItem.Name + ": " + GetVersadacResultText(iResult);
											}
										}
										break;
									case "Windows Domain":
										if (boolWinDomLoaded == false)
										{
											iResult = WinDom_LoadSecManDb(m_objMstSecManDb.SecManDbUjxPath, 
																	m_objMstSecManDb.Connection,
																	m_cbAuditTrailNewTransaction,
																	m_cbAuditTrailMessage,
																	m_cbGetLock,
																	m_cbReleaseLock);
											if(iResult >= 0)
											{
												boolWinDomLoaded = true;
											}
											else
											{
												sMsg = "Failed to load SecManWinDom.DLL for security item " + objSecurityItem.Name + ": " + GetWinDomResultText(iResult);
											}
										}
										break;
									default:
										// An unknown type gets a message but leaves iResult at 0,
										// so its continue flag stays set.
										sMsg = objSecurityItem.Type + " is not a valid security item type";
										break;
								}
							}
							catch (Exception ex)
							{
								// Only the message changes here. iResult keeps whatever the step
								// had set before the exception.
								sMsg = "Failed to load DLL for security item " + objSecurityItem.Name + ": " + ex.Message;
							}
							// Only a negative result code clears the flag, and that keeps the item
							// out of every later pass in this call.
							if (iResult < 0)
							{
								SetContinueDeployment(objSecurityItem.Type, objSecurityItem.Name, false);
							}
							// The message, which is empty after a successful load, goes to
							// LogNewMsg. A new audit transaction is recorded only when LogNewMsg
							// returns true.
							if (LogNewMsg(objSecurityItem.Id, sMsg) == true)
							{
								m_objAuditTrail.NewTransaction();
								m_objAuditTrail.LogMessage(sMsg);
							}
						}
					}
					
					
					//Download changes from the master security item
						
					iResult = 0;
					sMsg = "";
					for (Int32 iIndex = 0; iIndex < objSecurityItems.Count; iIndex++)
					{
						SecurityItem objSecurityItem = objSecurityItems.Get(iIndex);
						// This pass and every later one re-check IsMaster and the continue flag.
						// An item whose earlier step failed, or that reports itself as master
						// below, is skipped from then on.
						if (objSecurityItem.Enabled == true &&
							objSecurityItem.DeployableFromThisComputer == true &&
							objSecurityItem.IsMaster == false &&
							ContinueDeployment(objSecurityItem.Type, objSecurityItem.Name) == true)
						{
							sMsg = "";
							iResult = 0;
							try
							{
								switch (objSecurityItem.Type)
								{
									case "Evritor Suite Pc":
									case "Review S/W":
									case "QuickChart S/W":
										// If the managed handler was never created, the case does
										// nothing: iResult stays 0, the message stays empty and
										// the flag stays set. The native cases behave the same way
										// when their library is not loaded.
										if (m_objSecManSecManDb != null)
										{
											//Get the revision number from the security item
											Int32 iConfigurationRevision = -1;
											Int32 iOperationalRevision = -1;
											bool boolMaster = false;
											// Unlike the native GetRevision calls, this one also
											// reports whether the item is a master.
											iResult = m_objSecManSecManDb.SecManDb_GetRevision(objSecurityItem, out iConfigurationRevision, out iOperationalRevision, out boolMaster);
											if (iResult >= 0)
											{
												// Writing IsMaster here lets the reconcile and
												// download passes exclude an item that turns out to
												// be a master.
												objSecurityItem.IsMaster = boolMaster;
												objSecurityItem.ConfigurationRevision = iConfigurationRevision;
												objSecurityItem.OperationalRevision = iOperationalRevision;
												sMsg = "Communicated to security item " + objSecurityItem.Name + " (Configuration Rev: " + iConfigurationRevision.ToString() + ", Operational Rev: " + iOperationalRevision.ToString() + ")"; 
											}
											else
											{
												sMsg = "Failed to communicate to security item " + objSecurityItem.Name + ": " + m_objSecManSecManDb.GetSecManDBResultText(iResult);
											}
										}
										break;
									case "T800 / Eycon":
										if (boolT800Loaded)
										{
											//Get the revision number from the security item
											Int32 iConfigurationRevision = -1;
											Int32 iOperationalRevision = -1;
											// The -1 starting values are overwritten only through
											// the out parameters. The item's stored revisions
											// change only when the call succeeds.
											iResult = T800_GetRevision(objSecurityItem.Id, out iConfigurationRevision, out iOperationalRevision);
											if (iResult >= 0)
											{
												objSecurityItem.ConfigurationRevision = iConfigurationRevision;
												objSecurityItem.OperationalRevision = iOperationalRevision;

												sMsg = "Communicated to security item " + objSecurityItem.Name + " (Configuration Rev: " + iConfigurationRevision.ToString() + ", Operational Rev: " + iOperationalRevision.ToString() + ")"; 
											}
											else
											{
												sMsg = "Failed to communicate to security item " + objSecurityItem.Name + ": " + GetT800ResultText(iResult);
											}
										}
										break;
									case "5000 Series Instrument":
									case "6000 Series Instrument":
										if (bool5000Loaded)
										{
											//Get the revision number from the security item
											Int32 iConfigurationRevision = -1;
											Int32 iOperationalRevision = -1;
											iResult = s5000_GetRevision(objSecurityItem.Id, out iConfigurationRevision, out iOperationalRevision);
											if (iResult >= 0)
											{
												objSecurityItem.ConfigurationRevision = iConfigurationRevision;
												objSecurityItem.OperationalRevision = iOperationalRevision;
												sMsg = "Communicated to security item " + objSecurityItem.Name + " (Configuration Rev: " + iConfigurationRevision.ToString() + ", Operational Rev: " + iOperationalRevision.ToString() + ")"; 
											}
											else
											{
												sMsg = "Failed to communicate to security item " + objSecurityItem.Name + ": " + Get5000ResultText(iResult);
											}
										}
										break;
									case "versadac":
										if (boolVersadacLoaded)
										{
											//Get the revision number from the security item
											Int32 iConfigurationRevision = -1;
											Int32 iOperationalRevision = -1;
											iResult = versadac_GetRevision(objSecurityItem.Id, out iConfigurationRevision, out iOperationalRevision);
											if (iResult >= 0)
											{
												objSecurityItem.ConfigurationRevision = iConfigurationRevision;
												objSecurityItem.OperationalRevision = iOperationalRevision;
												sMsg = "Communicated to security item " + objSecurityItem.Name + " (Configuration Rev: " + iConfigurationRevision.ToString() + ", Operational Rev: " + iOperationalRevision.ToString() + ")"; 
											}
											else
											{
												sMsg = "Failed to communicate to security item " + objSecurityItem.Name + ": " + GetVersadacResultText(iResult);
											}
										}
										break;
									case "Windows Domain":
										if (boolWinDomLoaded)
										{
											//Get the revision number from the security item
											Int32 iConfigurationRevision = -1;
											Int32 iOperationalRevision = -1;
											iResult = WinDom_GetRevision(objSecurityItem.Id, out iConfigurationRevision, out iOperationalRevision);
											if (iResult >= 0)
											{
												objSecurityItem.ConfigurationRevision = iConfigurationRevision;
												objSecurityItem.OperationalRevision = iOperationalRevision;
												sMsg = "Communicated to security item " + objSecurityItem.Name + " (Configuration Rev: " + iConfigurationRevision.ToString() + ", Operational Rev: " + iOperationalRevision.ToString() + ")"; 
											}
											else
											{
												sMsg = "Failed to communicate to security item " + objSecurityItem.Name + ": " + GetWinDomResultText(iResult);
											}
										}
										break;
									default:
										sMsg = objSecurityItem.Type + " is not a valid security item type";
										break;

								}
							}
							catch (Exception ex)
							{
								sMsg = "Failed to communicate to security item " + objSecurityItem.Name + ": " + ex.Message;
								// Forcing -1 makes an exception clear the continue flag just as a
								// negative return code does.
								iResult = -1;
							}
							if (iResult < 0)
							{
								SetContinueDeployment(objSecurityItem.Type, objSecurityItem.Name, false);
							}
							if (LogNewMsg(objSecurityItem.Id, sMsg) == true)
							{
								m_objAuditTrail.NewTransaction();
								m_objAuditTrail.LogMessage(sMsg);
							}
						}
					}

					iResult = 0;
					for (Int32 iIndex = 0; iIndex < objSecurityItems.Count; iIndex++)
					{
						SecurityItem objSecurityItem = objSecurityItems.Get(iIndex);
						// Reconciling also requires a non-zero operational revision. Example: an
						// item reporting configuration 7 and operational 0 is skipped here, while
						// one reporting operational 3 is reconciled.
						if (objSecurityItem.Enabled == true && 
							objSecurityItem.DeployableFromThisComputer == true &&
							objSecurityItem.IsMaster == false &&
							ContinueDeployment(objSecurityItem.Type, objSecurityItem.Name) == true &&
							objSecurityItem.OperationalRevision != 0)
						{
							sMsg = "";
							iResult = 0;
							try
							{
								switch (objSecurityItem.Type)
								{
									case "Evritor Suite Pc":
									case "Review S/W":
									case "QuickChart S/W":
										if (m_objSecManSecManDb != null)
										{
											//Reconcile operational data changes
											iResult = m_objSecManSecManDb.SecManDb_Reconcile(objSecurityItem);
											if (iResult < 0)
											{
												sMsg = "Failed to reconcile changes from security item " + objSecurityItem.Name + ": " + m_objSecManSecManDb.GetSecManDBResultText(iResult);
											}
										}
										break;
									case "T800 / Eycon":
										if (boolT800Loaded)
										{
											//Reconcile operational data changes
											iResult = T800_Reconcile(objSecurityItem.Id);
											if (iResult < 0)
											{
												sMsg = "Failed to reconcile changes from security item " + objSecurityItem.Name + ": " + GetT800ResultText(iResult);
											}
										}
										break;
									case "5000 Series Instrument":
									case "6000 Series Instrument":
										if (bool5000Loaded)
										{
											//Reconcile operational data changes
											iResult = s5000_Reconcile(objSecurityItem.Id);
											if (iResult < 0)
											{
												sMsg = "Failed to reconcile changes from security item " + objSecurityItem.Name + ": " + Get5000ResultText(iResult);
											}
										}
										break;
									case "versadac":
										if (boolVersadacLoaded)
										{
											//Reconcile operational data changes
											iResult = versadac_Reconcile(objSecurityItem.Id);
											if (iResult < 0)
											{
												sMsg = "Failed to reconcile changes from security item " + objSecurityItem.Name + ": " + GetVersadacResultText(iResult);
											}
										}
										break;
									case "Windows Domain":
										if (boolWinDomLoaded)
										{
											//Reconcile operational data changes
											iResult = WinDom_Reconcile(objSecurityItem.Id);
											if (iResult < 0)
											{
												sMsg = "Failed to reconcile changes from security item " + objSecurityItem.Name + ": " + GetWinDomResultText(iResult);
											}
										}
										break;
									default:
										sMsg = objSecurityItem.Type + " is not a valid security item type";
										break;

								}
							}
							catch (Exception ex)
							{
								sMsg = "Failed to reconcile changes from security item " + objSecurityItem.Name + ": " + ex.Message;
								// As in the revision pass, an exception counts as a failure and
								// stops this item's download.
								iResult = -1;
							}
							if (iResult < 0)
							{
								SetContinueDeployment(objSecurityItem.Type, objSecurityItem.Name, false);
							}
							if (LogNewMsg(objSecurityItem.Id, sMsg) == true)
							{
								m_objAuditTrail.NewTransaction();
								m_objAuditTrail.LogMessage(sMsg);
							}
						}
					}

					// Read once and used both for the DeployedRevision update and for every
					// download comparison and message that follows.
					Int32 iMasterConfigurationRevision = m_objMstSecManDb.GetConfigurationRevision();
					// DeployedRevision is written before any download is attempted, so it follows
					// the master revision whatever the download results turn out to be.
					if (iMasterConfigurationRevision != m_objMstSecManDb.DeployedRevision)
					{
						ADODB.Command objCommand = new ADODB.Command();
						objCommand.ActiveConnection = m_objMstSecManDb.Connection;
						objCommand.CommandType = ADODB.CommandTypeEnum.adCmdText;
						// The integer revision is passed as a varchar input parameter of up to 255
						// characters holding its decimal text.
						objCommand.Parameters.Append(objCommand.CreateParameter("DeployedRevisionParam", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 255, iMasterConfigurationRevision.ToString()));
						string sCommand = "UPDATE Configuration SET Configuration.DeployedRevision = [DeployedRevisionParam];";
						objCommand.CommandText = sCommand;
						object recordsAffected = 0;
						// Execute returns the affected-row count through recordsAffected, which is
						// not read afterwards.
						objCommand.Execute(out recordsAffected, System.Type.Missing, -1);
					}
					
					//Download the configuration of the master security item to all slaves
					iResult = 0;
					for (Int32 iIndex = 0; iIndex < objSecurityItems.Count; iIndex++)
					{
						SecurityItem objSecurityItem = objSecurityItems.Get(iIndex);
						if (objSecurityItem.Enabled == true && 
							objSecurityItem.DeployableFromThisComputer == true &&
							objSecurityItem.IsMaster == false &&
							ContinueDeployment(objSecurityItem.Type, objSecurityItem.Name) == true)
						{
							// A download is needed when the item's configuration revision differs
							// from the master's or it still reports operational changes. Example:
							// with master 12, an item at 11/0 or 12/3 is downloaded, while one at
							// 12/0 is skipped.
							if (objSecurityItem.ConfigurationRevision != iMasterConfigurationRevision ||
								objSecurityItem.OperationalRevision != 0)
							{
								RetVal = true;
								sMsg = "";
								try
								{
									switch (objSecurityItem.Type)
									{
										case "Evritor Suite Pc":
										case "Review S/W":
										case "QuickChart S/W":
											if (m_objSecManSecManDb != null)
											{
												//Download the changes
												iResult = m_objSecManSecManDb.SecManDb_Download(objSecurityItem.Id, "", "", "", "");
												if (iResult >= 0)
												{
													sMsg = "Downloaded revision " + iMasterConfigurationRevision.ToString() + " to " + objSecurityItem.Name;
												}
												else
												{
													sMsg = "Failed to downloaded revision " + iMasterConfigurationRevision.ToString() + " to " + objSecurityItem.Name + ": " + m_objSecManSecManDb.GetSecManDBResultText(iResult);
												}
											}
											break;
										case "T800 / Eycon":
											if (boolT800Loaded)
											{
												//Download the changes
												iResult = T800_Download(objSecurityItem.Id, "", "", "", "");
												if (iResult >= 0)
												{
													sMsg = "Downloaded revision " + iMasterConfigurationRevision.ToString() + " to " + objSecurityItem.Name;
												}
												else
												{
													sMsg = "Failed to downloaded revision " + iMasterConfigurationRevision.ToString() + " to " + objSecurityItem.Name + ": " + GetT800ResultText(iResult);
												}
											}
											break;
										case "5000 Series Instrument":
										case "6000 Series Instrument":
											if (bool5000Loaded)
											{
												//Download the changes
												iResult = s5000_Download(objSecurityItem.Id, "", "", "", "");
												if (iResult >= 0)
												{
													sMsg = "Downloaded revision " + iMasterConfigurationRevision.ToString() + " to " + objSecurityItem.Name;
												}
												else
												{
													sMsg = "Failed to downloaded revision " + iMasterConfigurationRevision.ToString() + " to " + objSecurityItem.Name + ": " + Get5000ResultText(iResult);
												}
											}
											break;
										case "versadac":
											if (boolVersadacLoaded)
											{
												//Download the changes
												iResult = versadac_Download(objSecurityItem.Id, "", "", "", "");
												if (iResult >= 0)
												{
													sMsg = "Downloaded revision " + iMasterConfigurationRevision.ToString() + " to " + objSecurityItem.Name;
												}
												else
												{
													sMsg = "Failed to downloaded revision " + iMasterConfigurationRevision.ToString() + " to " + objSecurityItem.Name + ": " + GetVersadacResultText(iResult);
												}
											}
											break;
										case "Windows Domain":
											if (boolWinDomLoaded)
											{
												//Download the changes
												iResult = WinDom_Download(objSecurityItem.Id, "", "", "", "");
												if (iResult >= 0)
												{
													sMsg = "Downloaded revision " + iMasterConfigurationRevision.ToString() + " to " + objSecurityItem.Name;
												}
												else
												{
													sMsg = "Failed to downloaded revision " + iMasterConfigurationRevision.ToString() + " to " + objSecurityItem.Name + ": " + GetWinDomResultText(iResult);
												}
											}
											break;
										default:
											sMsg = objSecurityItem.Type + " is not a valid security item type";
											break;

									}
								}
								catch (Exception ex)
								{
									// In this pass an exception changes only the message. The
									// continue flag and RetVal are not touched.
									sMsg = "Failed to download revision " + iMasterConfigurationRevision.ToString() + " to security item " + objSecurityItem.Name + ": " + ex.Message;
								}
							
								if (LogNewMsg(objSecurityItem.Id, sMsg) == true)
								{
									m_objAuditTrail.NewTransaction();
									m_objAuditTrail.LogMessage(sMsg);
								}
							}
						}
					}
				}
			}
			catch (Exception ex)
			{
				// An exception anywhere outside the per-item handlers ends the whole update. It is
				// logged, and RetVal is returned as it stood at that point.
				sMsg = "AutoDeploy update exception: " + ex.Message;
				m_objLog.LogMsg(sMsg);
			}	

			return RetVal;
		}

		//---------------------------------------------------------------------------------------------------------
		private bool ContinueDeployment(string sSecurityItemType, string sSecurityItemName)
		{
			// Reads the flag for a type and name. A missing entry, at either the type or the name
			// level, is created as true and true is returned. The lookup therefore also registers
			// the item.
			bool boolRetVal = false;

			Dictionary<string, bool> dic;
			if (m_dicContinueDeployment.TryGetValue(sSecurityItemType, out dic) == true)
			{
				// When the name is missing, TryGetValue sets boolRetVal to false, and the line
				// that follows replaces it with true.
				if (dic.TryGetValue(sSecurityItemName, out boolRetVal) == false)
				{
					dic.Add(sSecurityItemName, true);
					boolRetVal = true;
				}
			}
			else
			{
				dic = new Dictionary<string, bool>();
				dic.Add(sSecurityItemName, true);
				m_dicContinueDeployment.Add(sSecurityItemType, dic);
				boolRetVal = true;
			}

			return boolRetVal;
		}
		//---------------------------------------------------------------------------------------------------------
		private void SetContinueDeployment(string sSecurityItemType, string sSecurityItemName, bool boolContinueDeployment)
		{
			// Inserts or overwrites the flag for a type and name, creating the inner dictionary
			// for a new type. Update uses it to reset flags to true before loading and to set them
			// false after a negative result.
			Dictionary<string, bool> dic;
			if (m_dicContinueDeployment.TryGetValue(sSecurityItemType, out dic) == true)
			{
				if (dic.ContainsKey(sSecurityItemName))
				{
					dic[sSecurityItemName] = boolContinueDeployment;
				}
				else
				{
					dic.Add(sSecurityItemName, boolContinueDeployment);
				}
			}
			else
			{
				dic = new Dictionary<string, bool>();
				dic.Add(sSecurityItemName, boolContinueDeployment);
				m_dicContinueDeployment.Add(sSecurityItemType, dic);
			}
		}
		//---------------------------------------------------------------------------------------------------------
		//Get functions that return error text for each external dll
		//Each function wraps the GetResultText function from within the relevant external dll

		private string Get5000ResultText(Int32 iErr)
		{
			string RetVal ="";
			try
			{
				Int32 iLen;
				// The buffer holds 256 characters, and its capacity is passed to the library as
				// the limit.
				StringBuilder sBuf = new StringBuilder(256);
				iLen = s5000_GetResultText(iErr, sBuf, sBuf.Capacity);
				// StringBuilder.ToString(0, iLen) throws ArgumentOutOfRangeException if iLen is
				// negative or greater than the text written. That exception is logged, and an
				// empty string is returned.
				RetVal = sBuf.ToString(0, iLen);
			}
			catch(Exception ex)
			{
				m_objLog.LogMsg("EXCEPTION Get5000ResultText: " + ex.Message);
			}
			return RetVal;
		}
		//---------------------------------------------------------------------------------------------------------
		private string GetT800ResultText(Int32 iErr)
		{
			string RetVal ="";
			try
			{
				Int32 iLen;
				StringBuilder sBuf = new StringBuilder(256);
				iLen = T800_GetResultText(iErr, sBuf, sBuf.Capacity);
				// Takes the first iLen characters of the T800 text. A bad length is caught and
				// logged, and an empty string is returned.
				RetVal = sBuf.ToString(0, iLen);
			}
			catch(Exception ex)
			{
				m_objLog.LogMsg("EXCEPTION Get5000ResultText: " + ex.Message);
			}
			return RetVal;
		}
		//---------------------------------------------------------------------------------------------------------
		private string GetVersadacResultText(Int32 iErr)
		{
			string RetVal ="";
			try
			{
				Int32 iLen;
				StringBuilder sBuf = new StringBuilder(256);
				iLen = versadac_GetResultText(iErr, sBuf, sBuf.Capacity);
				// Reads the versadac text in the same way, taking the first iLen characters.
				RetVal = sBuf.ToString(0, iLen);
			}
			catch(Exception ex)
			{
				m_objLog.LogMsg("EXCEPTION GetVersadacResultText: " + ex.Message);
			}
			return RetVal;
		}
		//---------------------------------------------------------------------------------------------------------
		private string GetWinDomResultText(Int32 iErr)
		{
			string RetVal ="";
			try
			{
				Int32 iLen;
				StringBuilder sBuf = new StringBuilder(256);
				iLen = WinDom_GetResultText(iErr, sBuf, sBuf.Capacity);
				// Reads the Windows Domain text in the same way, taking the first iLen characters.
				RetVal = sBuf.ToString(0, iLen);
			}
			catch(Exception ex)
			{
				m_objLog.LogMsg("EXCEPTION GetWinDomResultText: " + ex.Message);
			}
			return RetVal;
		}
	}
}
