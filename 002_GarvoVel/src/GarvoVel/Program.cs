namespace GarvoVel
{
    internal static class Program
    {
        /// <summary>
        ///  The main entry point for the application.
        /// </summary>
        [STAThread]
        static void Main(string[] args)
        {
            // To customize application configuration such as set high DPI settings or default font,
            // see https://aka.ms/applicationconfiguration.
            ApplicationConfiguration.Initialize();
            // The argument is a module's IP address (TCP/IP) or a serial port's name.
            var terminal = new Terminal();
            if (System.Net.IPAddress.TryParse(args[0], out _))
            {
                terminal.IPAdrs = args[0];
            }
            else
            {
                terminal.connectType = 1;
                terminal.PortName = args[0];
            }
            // The message loop runs until the Terminal window closes, which ends the application.
            Application.Run(terminal);
        }
    }
}
