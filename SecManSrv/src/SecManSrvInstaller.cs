/*
 * Registers the process as the Windows service "SecMan" through the .NET installer framework. The
 * constructor sets defaults, and OnBeforeInstall then picks the run-as account from installer
 * context parameters. Install registers the service through the child installers and afterwards,
 * for the LocalSystem account only, turns on desktop interaction through WMI. GetContextParameter
 * is the shared lookup that turns a missing parameter into an empty string.
 */
using System;
using System.ComponentModel;
using System.Collections;
using System.Configuration.Install;
using System.ServiceProcess;
using System.Management;

namespace SecManSrv
{
  [RunInstaller(true)]
  public class SecManSrvInstaller : System.Configuration.Install.Installer
  {
    private ServiceInstaller serviceInstaller;
    private ServiceProcessInstaller processInstaller;

    /// <summary>
    /// Both child installers must be in Installers so that base.Install registers the service with
    /// these settings.
    /// </summary>
    public SecManSrvInstaller()
    {
      processInstaller = new ServiceProcessInstaller();
      serviceInstaller = new ServiceInstaller();
      
      // Default Account, but this is overwritten in OnBeforeInstall()
      processInstaller.Account = ServiceAccount.LocalSystem;
      serviceInstaller.StartType = ServiceStartMode.Automatic;
      serviceInstaller.ServiceName = "SecMan";
      serviceInstaller.Description = "Evritor security manager";
      Installers.Add(serviceInstaller);
      Installers.Add(processInstaller);
    }

    /// <summary>
    /// Context.Parameters yields null for an absent key, so ToString throws and the catch returns
    /// ""; a missing Context ends the same way.
    /// </summary>
    public string GetContextParameter(string key)
    {
      string sValue = "";
      try
      {
        sValue = this.Context.Parameters[key].ToString();
      }
      catch
      {
        sValue = "";
      }
      return sValue;
    }

    /// <summary>
    /// Runs before Install, so the account chosen here is the one registered and the one Install
    /// tests for LocalSystem.
    /// </summary>
    protected override void OnBeforeInstall(System.Collections.IDictionary savedState)
    {
      base.OnBeforeInstall(savedState);

      // Account === User | LocalService | LocalSystem | NetworkService
      string sAccount = GetContextParameter("account");
      // Matching is case-insensitive through ToUpper, so "networkservice" selects NetworkService;
      // an empty or unrecognised value falls back to LocalSystem.
      if (sAccount.Length == 0) sAccount = "LOCALSYSTEM";
      switch (sAccount.ToUpper())
      {
        case "USER":
            processInstaller.Account = ServiceAccount.User;
            // Absent "user" or "password" parameters come through as empty strings rather than
            // null.
            processInstaller.Username = GetContextParameter("user");
            processInstaller.Password= GetContextParameter("password");
            break;
        case "LOCALSERVICE":
            processInstaller.Account = ServiceAccount.LocalService;
            break;
        case "LOCALSYSTEM":
            processInstaller.Account = ServiceAccount.LocalSystem;
            break;
        case "NETWORKSERVICE":
            processInstaller.Account = ServiceAccount.NetworkService;
            break;
        default:
            processInstaller.Account = ServiceAccount.LocalSystem;
            break;
      }
    }

    public override void Install(System.Collections.IDictionary stateSaver)
    {
      try
      {
        base.Install(stateSaver);
        // Only LocalSystem gets the desktop-interaction change; the other accounts skip the WMI
        // step entirely.
        if (processInstaller.Account == ServiceAccount.LocalSystem)
        {
          //
          // Service can be run by LocalSystem account, in which case we need to enable /interact with desktop/; this
          // cannot be set using Visual Studio, so we must use the service manager WMI interface as follows.
          //
          using (ManagementObject managementObject = new ManagementObject("WIN32_Service.Name='SecMan'"))
          {
            // In the Win32_Service Change method the sixth argument is DesktopInteract; nulls
            // leave the other ten settings unchanged.
            Object[] methodParameters = { null, null, null, null, null, true, null, null, null, null, null };
            Object result = managementObject.InvokeMethod("Change", methodParameters);
            // Change returns 0 on success, and any other code aborts the install.
            if (Convert.ToInt32(result.ToString()) != 0)
            {
              throw new Exception(String.Format("Failed to set Interact with Desktop (code={0})", result));
            }
          }
        }
      }
      catch (Exception e)
      {
        // Rewraps any failure with the same message and keeps the original as InnerException.
        throw new Exception(e.Message, e);
      }
    }
  }
}
