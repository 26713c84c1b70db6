// Stand-in for the .NET Framework's System.Deployment (ClickOnce), for building and running the agent under Mono.
// ClickOnce does not exist off Windows and Mono's own System.Deployment assembly has no ApplicationDeployment.
// Nothing on this machine is installed by ClickOnce, so the application is never network deployed and there
// is no current deployment; only the members the agent calls (About.cs, App.cs getClickOnceURL) are here.

namespace System.Deployment.Application
{
    public sealed class ApplicationDeployment
    {
        private readonly Uri activationUri;

        private ApplicationDeployment(Uri activationUri)
        {
            this.activationUri = activationUri;
        }

        // False: Mono has no ClickOnce installer, so no program here runs from a ClickOnce deployment.
        public static bool IsNetworkDeployed
        {
            get { return false; }
        }

        // The running ClickOnce deployment, or null when the application is not network deployed.
        public static ApplicationDeployment CurrentDeployment
        {
            get { return IsNetworkDeployed ? new ApplicationDeployment(null) : null; }
        }

        // The URL the deployment was launched from (null when it was launched without one).
        public Uri ActivationUri
        {
            get { return activationUri; }
        }
    }
}
