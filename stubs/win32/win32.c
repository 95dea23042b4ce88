/*
 * Stand-in for the Windows DLLs that Trends calls through Declare: kernel32, psapi, shell32, user32 and ole32.
 * Only the functions the code uses, doing their work on Linux. Paths are taken with either separator and
 * given back with backslashes, as Windows does. Item lists (PIDLs) are small numbers naming a path held here,
 * since the code keeps them in a 32-bit Integer.
 * .ci/test builds this file into stubs/win32/bin: libkernel32.so is loaded through LD_PRELOAD (mono resolves
 * kernel32 inside itself), libshell32.so, libpsapi.so, libuser32.so and libole32.so (the same library) are
 * found on LD_LIBRARY_PATH.
 * SHBrowseForFolderA shows no dialog: it returns the folder named in TRENDS_BROWSE_FOLDER, else it cancels.
 */
#include <pwd.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sys/stat.h>
#include <unistd.h>

#define CSIDL_PERSONAL 5
#define E_INVALIDARG 0x80070057

/* Copies s into buf of size chars with backslashes and returns its length. A path that doesn't fit is cut
   when cut is set, else nothing is copied and the size needed is returned. */
static int put_path(const char *s, char *buf, int size, int cut)
{
	int n = strlen(s), i;
	if (n >= size && !cut) return n + 1;
	if (n >= size) n = size - 1;
	for (i = 0; i < n; i++) buf[i] = s[i] == '/' ? '\\' : s[i];
	buf[n] = 0;
	return n;
}

static char *unix_path(const char *s)
{
	char *p = strdup(s), *c;
	for (c = p; *c; c++) if (*c == '\\') *c = '/';
	return p;
}

/* ---- kernel32 ---- */

int GetEnvironmentVariableA(const char *name, char *buf, int size)
{
	const char *v = getenv(name);
	int n;
	if (!v) return 0;
	n = strlen(v);
	if (n >= size) return n + 1;
	memcpy(buf, v, n + 1);
	return n;
}

int GetTempPathA(int size, char *buf)
{
	const char *t = getenv("TMPDIR");
	char path[4096];
	snprintf(path, sizeof path, "%s/", t && *t ? t : "/tmp");
	return put_path(path, buf, size, 0);
}

/* Read-only where no write bit is set: root may write anywhere, so access() would tell nothing. */
int GetFileAttributesA(const char *name)
{
	struct stat st;
	char *p = unix_path(name);
	int r = stat(p, &st), a = 0;
	free(p);
	if (r != 0) return -1;
	if (S_ISDIR(st.st_mode)) a |= 0x10;
	if (!(st.st_mode & 0222)) a |= 0x1;
	return a ? a : 0x80;
}

int GetCurrentProcess(void)
{
	return -1;
}

/* The one module known here is the program itself. */
int GetModuleHandleA(int name)
{
	return name == 0 ? 1 : 0;
}

/* ---- psapi ---- */

/* The managed .exe that mono runs: the first .exe argument of this process, made absolute. */
static char *exe_path(void)
{
	char cmd[8192], *a;
	FILE *f = fopen("/proc/self/cmdline", "r");
	size_t n;
	if (!f) return NULL;
	n = fread(cmd, 1, sizeof cmd - 1, f);
	fclose(f);
	cmd[n] = 0;
	for (a = cmd; a < cmd + n; a += strlen(a) + 1)
		if (strlen(a) > 4 && !strcasecmp(a + strlen(a) - 4, ".exe")) return realpath(a, NULL);
	return NULL;
}

int GetModuleFileNameExA(int process, int module, char *buf, int size)
{
	char *path = exe_path();
	int n = path && size > 0 ? put_path(path, buf, size, 1) : 0;
	free(path);
	return n;
}

int GetModuleBaseNameA(int process, int module, char *buf, int size)
{
	char *path = exe_path();
	int n = path && size > 0 ? put_path(strrchr(path, '/') + 1, buf, size, 1) : 0;
	free(path);
	return n;
}

/* ---- shell32 and ole32: item lists ---- */

static char **pidls;
static int npidls;

static int pidl_new(const char *path)
{
	int i;
	for (i = 0; i < npidls && pidls[i]; i++);
	if (i == npidls) pidls = realloc(pidls, ++npidls * sizeof *pidls);
	pidls[i] = unix_path(path);
	return i + 1;
}

int SHGetSpecialFolderLocation(int owner, int csidl, int *pidl)
{
	const char *home = getenv("HOME");
	char path[4096];
	if (csidl != CSIDL_PERSONAL) return E_INVALIDARG;
	if (!home || !*home) home = getpwuid(getuid())->pw_dir;
	snprintf(path, sizeof path, "%s/Documents", home);
	*pidl = pidl_new(path);
	return 0;
}

/* The buffer holds MAX_PATH characters, as on Windows. */
int SHGetPathFromIDListA(int pidl, char *buf)
{
	if (pidl <= 0 || pidl > npidls || !pidls[pidl - 1] || strlen(pidls[pidl - 1]) >= 260) return 0;
	put_path(pidls[pidl - 1], buf, 260, 0);
	return 1;
}

int SHBrowseForFolderA(void *browseInfo)
{
	const char *folder = getenv("TRENDS_BROWSE_FOLDER");
	return folder && *folder ? pidl_new(folder) : 0;
}

void CoTaskMemFree(int pidl)
{
	if (pidl > 0 && pidl <= npidls) {
		free(pidls[pidl - 1]);
		pidls[pidl - 1] = NULL;
	}
}

/* ---- user32 ---- */

/* No window of this thread is known here. */
int GetActiveWindow(void)
{
	return 0;
}
