/* Stand-in for TSSetup.dll, the maker's native Windows library, which can't be had here.
   It is not the maker's algorithm: PGetMachineCode mixes the network card's code (iCode)
   with the kind of code asked for (iCase 1 or 2) into an 8-digit machine code, so that
   each case gives its own code for the same card. Built as a shared library named
   TSSetup.dll by src/App.vbproj, which embeds it. */
int PGetMachineCode(int iCode, int iCase)
{
    unsigned int v = (unsigned int)iCode * 2654435761u + (unsigned int)iCase * 40503u;
    return (int)(v % 100000000u);
}
