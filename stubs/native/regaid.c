/*
 * Stand-in for regaid.dll (CHECKASPENPLUS, declared in src/modCommon.vb).
 * It finds nothing installed: the caller (ATVService.PropertiesAndInit.vb, ClassInit) treats a value > 0 as
 * "process simulator found", so this always returns 0 (not found).
 */
int CHECKASPENPLUS(void) { return 0; }
