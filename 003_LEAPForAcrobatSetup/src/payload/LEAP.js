// Folder-level script of the LEAP plug-in, copied into the reader's Javascripts folder by
// LEAPForAcrobatSetup. Plainest working form: it only reports that the plug-in is loaded.
console.println("LEAP plug-in loaded");
