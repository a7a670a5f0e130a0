/*
 * Registers the service with Windows at install time: the constructor builds a process installer
 * that runs the service as LocalSystem and a service installer with automatic start, then adds
 * both to Installers.
 */
using System.Configuration.Install;
using System.ComponentModel;
using System.ServiceProcess;

namespace LorviTia
{
/// <summary>
/// RunInstaller(true) lets installer tools such as installutil find and run this class.
/// </summary>
[RunInstaller(true)]
public class ProjectInstaller : Installer
{

    private IContainer components;

    //Installer overrides Dispose to clean up the component list.
    protected override void Dispose(bool disposing)
    {
        try
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
        }
        finally
        {
            base.Dispose(disposing);
        }
    }

    private void InitializeComponent()
    {
            this.LorviTia_SPI = new ServiceProcessInstaller();
            this.LorviTiaInstaller = new ServiceInstaller();
            // 
            // LorviTia_SPI
            // 
            this.LorviTia_SPI.Account = ServiceAccount.LocalSystem;
            this.LorviTia_SPI.Password = null;
            this.LorviTia_SPI.Username = null;
            this.LorviTia_SPI.AfterInstall += this.LorviTia_SPI_AfterInstall;
            // 
            // LorviTiaInstaller
            // 
            this.LorviTiaInstaller.Description = "CYNORIX Statistikexport";
            this.LorviTiaInstaller.DisplayName = "CYNORIX StatistikExport";
            this.LorviTiaInstaller.ServiceName = "CYNORIX Statistikexport";
            this.LorviTiaInstaller.StartType = ServiceStartMode.Automatic;
            this.LorviTiaInstaller.AfterInstall += this.LorviTiaInstaller_AfterInstall;
            // 
            // ProjectInstaller
            // 
            this.Installers.AddRange(new Installer[] {
            this.LorviTia_SPI,
            this.LorviTiaInstaller});

    }

    /// <summary>
    /// InitializeComponent must run here so Installers is filled before installation begins.
    /// </summary>
    public ProjectInstaller()
    {

        // This call is required by the Designer.
        InitializeComponent();

    }

    internal ServiceProcessInstaller LorviTia_SPI;
    internal ServiceInstaller LorviTiaInstaller;
    private void LorviTiaInstaller_AfterInstall(object sender, InstallEventArgs e)
    {

    }
    private void LorviTia_SPI_AfterInstall(object sender, InstallEventArgs e)
    {

    }
    
}

}
