using System.ComponentModel;
using System.IO;

namespace LPFile
{
    partial class SolvoRo
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private IContainer components;
        private FileSystemWatcher LPFileWatcher;

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent(string WatcherPath)
        {
            this.LPFileWatcher = new FileSystemWatcher();
            ((ISupportInitialize)(this.LPFileWatcher)).BeginInit();
            // 
            // LPFileWatcher
            // 
            this.LPFileWatcher.EnableRaisingEvents = true;
            this.LPFileWatcher.NotifyFilter = NotifyFilters.FileName;
            this.LPFileWatcher.Path = WatcherPath;
            this.LPFileWatcher.Created += new FileSystemEventHandler(this.LPFileCreated);
            // 
            // SolvoRo
            // 
            this.ServiceName = "SolvoRo";
            ((ISupportInitialize)(this.LPFileWatcher)).EndInit();
        }
    }
}
