/*
 * Entry point that registers handlers which log any unhandled exception. It then either runs the
 * service directly in an interactive session or hands it to the service control manager.
 */
using System;
using MessageToolkit.Log;
using System.ServiceProcess;
using System.Windows.Forms;

namespace BaxiAgentService
{
    static class Program
    {
        /// <summary> 
        /// The main entry point for the application.
        /// </summary>
        static void Main(string[] args)
        {
            // Both handlers only write the exception to the log.
            AppDomain.CurrentDomain.UnhandledException += CurrentDomain_UnhandledException;
            Application.ThreadException += Application_ThreadException;
            
            if (MessageToolkit.Miscellaneous.Misc.UserInteractive)
            {
                BaxiAgentService BaxiAgentService = new BaxiAgentService(args);
                // Blocks until OnStart's message loop ends and a console line is read.
                BaxiAgentService.TestStartupAndStop(args);
            }
            else
            {
                ServiceBase[] ServicesToRun;
                ServicesToRun = new ServiceBase[] 
                { 
                    new BaxiAgentService(args) 
                };
                // Blocks while the service control manager drives OnStart and OnStop.
                ServiceBase.Run(ServicesToRun);
            }
        }
        private static void Application_ThreadException(object sender, System.Threading.ThreadExceptionEventArgs e)
        {
            LogUnhandledException(e.Exception);
        }

        private static void CurrentDomain_UnhandledException(object sender, UnhandledExceptionEventArgs e)
        {
            // The exception object is cast to Exception; the log line appends the stack trace
            // after ToString.
            LogUnhandledException((Exception)e.ExceptionObject);
        }

        private static void LogUnhandledException(Exception e)
        {
            Logger.Msg("BaxiAgentService.UnhandledException", "Exception: "+e.ToString()+"--StackTrace: "+e.StackTrace);
        }
    }
}
