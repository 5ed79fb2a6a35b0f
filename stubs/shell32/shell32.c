/* Stand-in for the Windows shell's shell32.dll, of which the project calls only SHChangeNotify
   (AppHepler.RegistryStartupFile, after writing a file association). Mono loads this library,
   libshell32.so, for "shell32.dll". No shell here caches file associations, so it only returns. */
void SHChangeNotify(unsigned int wEventId, unsigned int uFlags, void *dwItem1, void *dwItem2)
{
}
