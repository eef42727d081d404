/*
 * wince.c - the device stand-in: a plain replacement for the Pocket PC (Windows CE) that the
 * programs of this tree were written for. It is not the device and does none of its work beyond
 * what the programs ask of it here.
 *
 * Loaded with LD_PRELOAD (beside MONO_IOMAP=all) it maps CE paths onto this machine:
 *   - a path holding "file:" keeps only what follows the last one (the programs build paths from
 *     CodeBase, and Mono takes "file:/x" for a relative path);
 *   - "\" becomes "/";
 *   - the CE root folders \Windows and \Temp live under the folder named by WINCE_ROOT;
 *   - mkdir makes missing parents; a managed program that is executed runs under mono, and the
 *     file of a running program (or of one being started) cannot be deleted;
 *   - a program named without a folder is found in \Windows (it is on the search path; mono is
 *     given the path of an assembly found there);
 *   - the boot loader (the assembly at the tree's root, above WINCE_ROOT) is started through the
 *     stand-in's loader (loader.cs, built as loader.exe beside this library), which reports WinCE.
 * Loaded through Mono's dllmap in place of coredll.dll and toolhelp.dll, it exports what the code
 * imports from them: CreateProcess starts the named program (under mono when it is an assembly)
 * and fails for what is not there; the toolhelp calls list the device's processes (those running
 * with the stand-in on this tree's WINCE_ROOT), a mono process by its assembly's file name;
 * KernelIoControl, SetCleanRebootFlag and GwesPowerOffSystem report on stderr what the device
 * would do.
 */
#define _GNU_SOURCE
#include <dirent.h>
#include <dlfcn.h>
#include <errno.h>
#include <fcntl.h>
#include <limits.h>
#include <stdarg.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sys/stat.h>
#include <sys/statfs.h>
#include <sys/statvfs.h>
#include <sys/time.h>
#include <sys/types.h>
#include <unistd.h>
#include <utime.h>

#define MAPMAX 4096

static void *real(const char *name)
{
	return dlsym(RTLD_NEXT, name);
}

/* Maps a CE or CodeBase-style path into out (at most MAPMAX bytes); returns out, or the path
 * itself when nothing needs mapping. */
static const char *map(const char *path, char *out)
{
	const char *p, *root;
	char *q;
	size_t n;

	if (path == NULL)
		return path;
	p = strstr(path, "file:");
	if (p != NULL)
		while (strstr(p + 5, "file:") != NULL)
			p = strstr(p + 5, "file:");
	if (p != NULL)
		p += 5;
	else if (strchr(path, '\\') == NULL && strncasecmp(path, "/Windows", 8) != 0 && strncasecmp(path, "/Temp", 5) != 0)
		return path;
	else
		p = path;
	out[0] = 0;
	root = getenv("WINCE_ROOT");
	if (root != NULL && (p[0] == '/' || p[0] == '\\')
	    && ((strncasecmp(p + 1, "Windows", 7) == 0 && (p[8] == 0 || p[8] == '/' || p[8] == '\\'))
		|| (strncasecmp(p + 1, "Temp", 4) == 0 && (p[5] == 0 || p[5] == '/' || p[5] == '\\'))))
		snprintf(out, MAPMAX, "%s", root);
	n = strlen(out);
	snprintf(out + n, MAPMAX - n, "%s", p);
	for (q = out; *q; q++)
		if (*q == '\\')
			*q = '/';
	return out;
}

#define MAPPED(var, src) char var##_buf[MAPMAX]; const char *var = map(src, var##_buf)

static int mkparents(const char *path)
{
	int (*mk)(const char *, mode_t) = real("mkdir");
	char tmp[MAPMAX];
	char *q;

	snprintf(tmp, sizeof tmp, "%s", path);
	for (q = tmp + 1; *q; q++) {
		if (*q != '/')
			continue;
		*q = 0;
		mk(tmp, 0777);
		*q = '/';
	}
	return 0;
}

#define WRAPOPEN(name) \
	int name(const char *path, int flags, ...) \
	{ \
		int (*f)(const char *, int, ...) = real(#name); \
		mode_t mode = 0; \
		va_list ap; \
		MAPPED(m, path); \
		va_start(ap, flags); \
		if (flags & (O_CREAT | O_TMPFILE)) \
			mode = va_arg(ap, int); \
		va_end(ap); \
		return f(m, flags, mode); \
	}

WRAPOPEN(open)
WRAPOPEN(open64)

int __open_2(const char *path, int flags)
{
	int (*f)(const char *, int) = real("__open_2");
	MAPPED(m, path);
	return f(m, flags);
}

int creat(const char *path, mode_t mode)
{
	int (*f)(const char *, mode_t) = real("creat");
	MAPPED(m, path);
	return f(m, mode);
}

FILE *fopen(const char *path, const char *mode)
{
	FILE *(*f)(const char *, const char *) = real("fopen");
	MAPPED(m, path);
	return f(m, mode);
}

FILE *fopen64(const char *path, const char *mode)
{
	FILE *(*f)(const char *, const char *) = real("fopen64");
	MAPPED(m, path);
	return f(m, mode);
}

#define WRAP1(ret, name, T1) \
	ret name(const char *path, T1 a) \
	{ \
		ret (*f)(const char *, T1) = real(#name); \
		MAPPED(m, path); \
		return f(m, a); \
	}
#define WRAP0(ret, name) \
	ret name(const char *path) \
	{ \
		ret (*f)(const char *) = real(#name); \
		MAPPED(m, path); \
		return f(m); \
	}
#define WRAP2P(ret, name) \
	ret name(const char *from, const char *to) \
	{ \
		ret (*f)(const char *, const char *) = real(#name); \
		MAPPED(a, from); \
		MAPPED(b, to); \
		return f(a, b); \
	}

WRAP1(int, stat, struct stat *)
WRAP1(int, lstat, struct stat *)
WRAP1(int, stat64, struct stat64 *)
WRAP1(int, lstat64, struct stat64 *)
WRAP1(int, access, int)
WRAP1(int, chmod, mode_t)
WRAP1(int, truncate, off_t)
WRAP1(int, utime, const struct utimbuf *)
WRAP1(int, utimes, const struct timeval *)
WRAP1(int, lutimes, const struct timeval *)
WRAP1(int, statfs, struct statfs *)
WRAP1(int, statvfs, struct statvfs *)
WRAP1(char *, realpath, char *)
WRAP0(DIR *, opendir)
WRAP0(int, rmdir)

/* Reads /proc/<pid>/<what> (cmdline, environ: strings each ended by a NUL) into buf. */
static size_t read_proc(pid_t pid, const char *what, char *buf, size_t size)
{
	FILE *(*fo)(const char *, const char *) = real("fopen");
	char file[64];
	FILE *fp;
	size_t len = 0;

	snprintf(file, sizeof file, "/proc/%d/%s", (int)pid, what);
	if ((fp = fo(file, "rb")) != NULL) {
		len = fread(buf, 1, size, fp);
		fclose(fp);
	}
	return len;
}

/* A child of this process that is not yet loaded (forked, not yet executed) is waited for. */
static void settle_children(void)
{
	DIR *(*od)(const char *) = real("opendir");
	FILE *(*fo)(const char *, const char *) = real("fopen");
	static char self[4096], child[4096];
	size_t n = read_proc(getpid(), "cmdline", self, sizeof self);
	int i, waiting = 1;

	for (i = 0; waiting && i < 300; i++) {
		DIR *d = od("/proc");
		struct dirent *e;

		waiting = 0;
		while (d != NULL && !waiting && (e = readdir(d)) != NULL) {
			char file[300], stat[512], *p;
			FILE *fp;
			size_t len;

			snprintf(file, sizeof file, "/proc/%s/stat", e->d_name);
			if (e->d_name[0] < '1' || e->d_name[0] > '9' || (fp = fo(file, "rb")) == NULL)
				continue;
			len = fread(stat, 1, sizeof stat - 1, fp);
			fclose(fp);
			stat[len] = 0;
			p = strrchr(stat, ')');
			if (p == NULL || atoi(p + 4) != (int)getpid())
				continue;
			waiting = read_proc(atoi(e->d_name), "cmdline", child, sizeof child) == n && memcmp(self, child, n) == 0;
		}
		if (d != NULL)
			closedir(d);
		if (waiting)
			usleep(10000);
	}
}

/* As on the device, the file of a running program cannot be deleted. */
static int running(const char *path)
{
	DIR *(*od)(const char *) = real("opendir");
	DIR *d = od("/proc");
	struct dirent *e;
	int (*sf)(const char *, struct stat *) = real("stat");
	char cmd[4096];
	struct stat st, other;
	int found = 0;

	if (sf(path, &st) != 0 || !S_ISREG(st.st_mode))
		return 0;
	settle_children();

	while (d != NULL && !found && (e = readdir(d)) != NULL) {
		size_t len;
		const char *arg;

		if (e->d_name[0] < '1' || e->d_name[0] > '9')
			continue;
		len = read_proc(atoi(e->d_name), "cmdline", cmd, sizeof cmd - 1);
		cmd[len] = 0;
		for (arg = cmd; arg < cmd + len && !found; arg += strlen(arg) + 1)
			found = arg[0] == '/' && sf(arg, &other) == 0 && other.st_ino == st.st_ino && other.st_dev == st.st_dev;
	}
	if (d != NULL)
		closedir(d);
	return found;
}

int unlink(const char *path)
{
	int (*f)(const char *) = real("unlink");
	MAPPED(m, path);

	if (running(m)) {
		errno = EACCES;
		return -1;
	}
	return f(m);
}

WRAP0(int, remove)
WRAP0(int, chdir)
WRAP2P(int, rename)
WRAP2P(int, link)
WRAP2P(int, symlink)

ssize_t readlink(const char *path, char *buf, size_t len)
{
	ssize_t (*f)(const char *, char *, size_t) = real("readlink");
	MAPPED(m, path);
	return f(m, buf, len);
}

int fstatat(int dir, const char *path, struct stat *st, int flags)
{
	int (*f)(int, const char *, struct stat *, int) = real("fstatat");
	MAPPED(m, path);
	return f(dir, m, st, flags);
}

int fstatat64(int dir, const char *path, struct stat64 *st, int flags)
{
	int (*f)(int, const char *, struct stat64 *, int) = real("fstatat64");
	MAPPED(m, path);
	return f(dir, m, st, flags);
}

int utimensat(int dir, const char *path, const struct timespec *t, int flags)
{
	int (*f)(int, const char *, const struct timespec *, int) = real("utimensat");
	MAPPED(m, path);
	return f(dir, m, t, flags);
}

int mkdir(const char *path, mode_t mode)
{
	int (*f)(const char *, mode_t) = real("mkdir");
	MAPPED(m, path);
	mkparents(m);
	return f(m, mode);
}

/* A managed program (an assembly, whatever its name: .exe, .ipkg, bios.vga) runs under mono. */
static int is_assembly(const char *path)
{
	char head[2] = { 0, 0 };
	FILE *(*fo)(const char *, const char *) = real("fopen");
	FILE *fp = fo(path, "rb");

	if (fp == NULL)
		return 0;
	if (fread(head, 1, 2, fp) != 2)
		head[0] = 0;
	fclose(fp);
	return head[0] == 'M' && head[1] == 'Z';
}

/* As on the device, a program named without a folder is found in \Windows: it is on the search path. */
__attribute__((constructor)) static void windows_on_path(void)
{
	const char *root = getenv("WINCE_ROOT"), *path = getenv("PATH");
	char buf[MAPMAX];

	if (root == NULL || path == NULL)
		return;
	snprintf(buf, sizeof buf, "%s/Windows", root);
	if (strstr(path, buf) != NULL)
		return;
	snprintf(buf, sizeof buf, "%s:%s/Windows", path, root);
	setenv("PATH", buf, 1);
}

/* The stand-in's loader, loader.exe beside this library: it starts a program as the device does. */
static const char *loader(void)
{
	static char path[MAPMAX];
	Dl_info info;

	if (path[0] == 0 && dladdr((void *)loader, &info) != 0 && strrchr(info.dli_fname, '/') != NULL)
		snprintf(path, sizeof path, "%.*s/loader.exe", (int)(strrchr(info.dli_fname, '/') - info.dli_fname), info.dli_fname);
	return path;
}

/* Whether prog is the boot loader: the assembly at the tree's root (the folder above WINCE_ROOT). */
static int is_boot_loader(const char *prog)
{
	char *(*rp)(const char *, char *) = real("realpath");
	const char *root = getenv("WINCE_ROOT");
	char file[PATH_MAX], tree[PATH_MAX], up[MAPMAX];

	if (root == NULL || rp(prog, file) == NULL || !is_assembly(file))
		return 0;
	*strrchr(file, '/') = 0;
	snprintf(up, sizeof up, "%s/..", root);
	return rp(up, tree) != NULL && strcmp(file, tree) == 0;
}

/* A mono command line runs its assembly as the device starts it: a bare name that is not in the
 * current folder is the program in \Windows, and the boot loader runs through the loader. */
static char *const *as_device(char *const argv[])
{
	const char *base = strrchr(argv[0], '/') ? strrchr(argv[0], '/') + 1 : argv[0];
	const char *root = getenv("WINCE_ROOT");
	int (*ac)(const char *, int) = real("access");
	char **v, windows[MAPMAX];
	int i = 1, n;

	if (strncmp(base, "mono", 4) != 0)
		return argv;
	while (argv[i] != NULL && argv[i][0] == '-')
		i++;
	if (argv[i] == NULL)
		return argv;
	for (n = i; argv[n] != NULL; n++)
		;
	v = calloc(n + 2, sizeof *v);
	memcpy(v, argv, (n + 1) * sizeof *v);
	snprintf(windows, sizeof windows, "%s/Windows/%s", root ? root : "", v[i]);
	if (root != NULL && strchr(v[i], '/') == NULL && ac(v[i], F_OK) != 0 && ac(windows, F_OK) == 0)
		v[i] = strdup(windows);
	if (is_boot_loader(v[i]) && loader()[0] != 0) {
		memmove(v + i + 1, v + i, (n - i + 1) * sizeof *v);
		v[i] = (char *)loader();
	}
	return v;
}

static char **mapped_argv(const char *prog, char *const argv[], char *bufs)
{
	int n = 0, i = 1, j = 0;
	char **v;

	while (argv != NULL && argv[n] != NULL)
		n++;
	v = calloc(n + 3, sizeof(char *));
	if (is_assembly(prog)) {
		v[j++] = "mono";
		v[j++] = (char *)prog;
	} else {
		v[j++] = n > 0 ? argv[0] : (char *)prog;
	}
	for (; i < n; i++) {
		const char *m = map(argv[i], bufs);
		struct stat st;
		int (*sf)(const char *, struct stat *) = real("stat");

		if (m != argv[i] && sf(m, &st) == 0)
			v[j++] = strdup(m);
		else
			v[j++] = argv[i];
	}
	v[j] = NULL;
	return v;
}

int execve(const char *path, char *const argv[], char *const envp[])
{
	int (*f)(const char *, char *const[], char *const[]) = real("execve");
	int (*fp)(const char *, char *const[], char *const[]) = real("execvpe");
	char buf[MAPMAX];
	MAPPED(m, path);
	char **v = mapped_argv(m, argv, buf);

	if (strcmp(v[0], "mono") == 0 && v[1] == m)
		return fp("mono", as_device(v), envp);
	return f(m, as_device(v), envp);
}

int execv(const char *path, char *const argv[])
{
	return execve(path, argv, environ);
}

int execvp(const char *file, char *const argv[])
{
	int (*fp)(const char *, char *const[], char *const[]) = real("execvpe");

	if (strchr(file, '/') != NULL || strchr(file, '\\') != NULL || strstr(file, "file:") != NULL)
		return execve(file, argv, environ);
	return fp(file, as_device(argv), environ);
}

/* ---- coredll.dll ---- */

typedef struct {
	int process, thread, process_id, thread_id;
} PROCESS_INFORMATION;

int CreateProcess(const char *image, const char *cmdline, void *pa, void *ta, int inherit, int flags,
		  void *env, void *dir, void *startup, PROCESS_INFORMATION *pi)
{
	char buf[MAPMAX], *argv[64], *line, *tok, *save = NULL;
	const char *m = map(image, buf);
	int (*sf)(const char *, struct stat *) = real("stat");
	struct stat st;
	pid_t pid;
	int n = 0;

	(void)pa; (void)ta; (void)inherit; (void)flags; (void)env; (void)dir; (void)startup;
	if (image == NULL || sf(m, &st) != 0 || !S_ISREG(st.st_mode)) {
		fprintf(stderr, "wince: CreateProcess(%s): not found\n", image ? image : "(null)");
		return 0;
	}
	if (is_assembly(m))
		argv[n++] = "mono";
	argv[n++] = strdup(m);
	line = strdup(cmdline ? cmdline : "");
	for (tok = strtok_r(line, " ", &save); tok != NULL && n < 63; tok = strtok_r(NULL, " ", &save))
		argv[n++] = tok;
	argv[n] = NULL;
	pid = fork();
	if (pid < 0)
		return 0;
	if (pid == 0) {
		int (*fp)(const char *, char *const[], char *const[]) = real("execvpe");
		fp(argv[0], as_device(argv), environ);
		_exit(127);
	}
	if (pi != NULL)
		pi->process = pi->process_id = (int)pid;
	fprintf(stderr, "wince: CreateProcess(%s): started as %d\n", image, (int)pid);
	return 1;
}

int KernelIoControl(int code, void *in, int insize, void *out, int outsize, int *returned)
{
	(void)in; (void)insize; (void)out; (void)outsize;
	if (returned != NULL)
		*returned = 0;
	if (code == 0x101003C)
		fprintf(stderr, "wince: KernelIoControl(IOCTL_HAL_REBOOT): the device would reset now\n");
	else
		fprintf(stderr, "wince: KernelIoControl(0x%x): the device would do this I/O control\n", code);
	return 1;
}

void SetCleanRebootFlag(void)
{
	fprintf(stderr, "wince: SetCleanRebootFlag: the next reset would wipe the device (hard reset)\n");
}

void GwesPowerOffSystem(void)
{
	fprintf(stderr, "wince: GwesPowerOffSystem: the device would power off now\n");
}

/* ---- toolhelp.dll ---- */

#define MAXSNAP 16
#define MAXPROC 4096

typedef struct {
	int used, count, pos;
	int pid[MAXPROC], ppid[MAXPROC];
	char name[MAXPROC][128];
} SNAPSHOT;

static SNAPSHOT *snaps[MAXSNAP];

/* A process's name as the device shows it: a mono process by its assembly's file name. */
static void process_name(int pid, char *name, size_t size)
{
	char path[64], cmd[4096];
	const char *base, *arg;
	FILE *(*fo)(const char *, const char *) = real("fopen");
	FILE *fp;
	size_t len = read_proc(pid, "cmdline", cmd, sizeof cmd - 1);

	name[0] = 0;
	cmd[len] = 0;
	base = strrchr(cmd, '/') ? strrchr(cmd, '/') + 1 : cmd;
	if (len > 0 && strncmp(base, "mono", 4) == 0) {
		for (arg = cmd + strlen(cmd) + 1; arg < cmd + len; arg += strlen(arg) + 1) {
			if (arg[0] == '-' || strcmp(arg, loader()) == 0)
				continue;
			base = strrchr(arg, '/') ? strrchr(arg, '/') + 1 : arg;
			snprintf(name, size, "%s", base);
			return;
		}
	}
	snprintf(path, sizeof path, "/proc/%d/comm", pid);
	fp = fo(path, "rb");
	if (fp != NULL) {
		if (fgets(name, (int)size, fp) == NULL)
			name[0] = 0;
		fclose(fp);
		name[strcspn(name, "\n")] = 0;
	}
}

/* The device's processes: those that run with the stand-in on this tree (its WINCE_ROOT). */
static int on_device(int pid)
{
	static char env[1 << 16];
	char want[MAPMAX];
	const char *var;
	size_t len = read_proc(pid, "environ", env, sizeof env - 1);

	env[len] = 0;
	snprintf(want, sizeof want, "WINCE_ROOT=%s", getenv("WINCE_ROOT") ? getenv("WINCE_ROOT") : "");
	for (var = env; var < env + len; var += strlen(var) + 1)
		if (strcmp(var, want) == 0)
			return 1;
	return 0;
}

intptr_t CreateToolhelp32Snapshot(unsigned flags, unsigned pid)
{
	DIR *(*od)(const char *) = real("opendir");
	DIR *d = od("/proc");
	struct dirent *e;
	SNAPSHOT *s;
	int h;

	(void)flags; (void)pid;
	for (h = 0; h < MAXSNAP && snaps[h] != NULL; h++)
		;
	if (h == MAXSNAP || d == NULL)
		return -1;
	s = calloc(1, sizeof *s);
	while ((e = readdir(d)) != NULL && s->count < MAXPROC) {
		char *end;
		long p = strtol(e->d_name, &end, 10);

		if (*end != 0 || p <= 0 || !on_device((int)p))
			continue;
		process_name((int)p, s->name[s->count], sizeof s->name[0]);
		if (s->name[s->count][0] == 0)
			continue;
		s->pid[s->count++] = (int)p;
	}
	closedir(d);
	snaps[h] = s;
	return h + 1;
}

static int fill(intptr_t h, unsigned char *pe, int first)
{
	SNAPSHOT *s = (h >= 1 && h <= MAXSNAP) ? snaps[h - 1] : NULL;
	uint32_t v;
	const char *n;
	int i;

	if (s == NULL || pe == NULL)
		return 0;
	if (first)
		s->pos = 0;
	if (s->pos >= s->count)
		return 0;
	v = (uint32_t)s->pid[s->pos];
	memcpy(pe + 8, &v, 4);
	memset(pe + 36, 0, 520);
	n = s->name[s->pos];
	for (i = 0; n[i] && i < 259; i++)
		pe[36 + 2 * i] = (unsigned char)n[i];
	s->pos++;
	return 1;
}

int Process32First(intptr_t h, unsigned char *pe)
{
	return fill(h, pe, 1);
}

int Process32Next(intptr_t h, unsigned char *pe)
{
	return fill(h, pe, 0);
}

int CloseToolhelp32Snapshot(intptr_t h)
{
	if (h < 1 || h > MAXSNAP || snaps[h - 1] == NULL)
		return 0;
	free(snaps[h - 1]);
	snaps[h - 1] = NULL;
	return 1;
}
