/* Stand-in for the network key's DLL (AECHSP32.DLL): no key is ever found, so login and logout refuse. */
#define HASP_NOT_FOUND (-1)

int HaspLogIn(int seed, int program, int pass1, int pass2, int ret1, int ret2, int ret3, int ret4)
{
	return HASP_NOT_FOUND;
}

int HaspLogOut(int seed, int program, int pass1, int pass2, int ret1, int ret2, int ret3, int ret4, int mode)
{
	return HASP_NOT_FOUND;
}
