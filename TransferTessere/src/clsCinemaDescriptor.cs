/*
 * Holds one cinema's local database and hub settings, and runs a hub-to-cinema transfer for it on
 * its own thread. The constructor builds the clsTransferHubToOneCinema object from those settings.
 * StartCinema marks the transfer as working and runs its Export on a new thread, which it keeps in
 * Thread.
 */
using System.Threading;

namespace TransferTessere
{
    public class clsCinemaDescriptor
    {
        public int IdCinema;
        public string Descr = "";
        public bool Enabled;
        public string User = "cinema";
        public string Password = "cinema";
        public string TnsName = "";
        public clsTransferHubToOneCinema Transfer = null;
        public Thread Thread = null;

        public string UserHub = "cinema";
        public string PasswordHub = "cinema";
        public string DataSourceHub = "inet";


        public clsCinemaDescriptor(int IdCinema,string Descr,bool Enabled,string User,string Password,string TnsName,int MaxTransfer, string UserHub, string PasswordHub, string DataSourceHub)
        {
            this.IdCinema = IdCinema;
            this.Descr = Descr;
            this.Enabled = Enabled;
            this.User = User;
            this.Password = Password;
            this.TnsName = TnsName;

            this.UserHub = UserHub;
            this.PasswordHub = PasswordHub;
            this.DataSourceHub = DataSourceHub;

            // MaxTransfer is not stored here. It is passed only to the transfer object.
            this.Transfer = new clsTransferHubToOneCinema(IdCinema, MaxTransfer,User,Password,TnsName,this.UserHub,this.PasswordHub,this.DataSourceHub);
        }

        public void StartCinema()
        {
            // Working is set before the thread starts, so it already reads true when StartCinema
            // returns.
            Transfer.Working = true;
            Thread = new Thread(ExportToCinema);
            Thread.Start();
        }

        private void ExportToCinema()
        {
            Transfer.Export();
        }

        public override string ToString()
        {
            // Used for log lines. It leaves out all credentials.
            return "Cinema IdCinema = " + IdCinema.ToString() + 
                    " Descr = " + Descr +
                    " TnsName = "+ TnsName;
        }


    }
}
