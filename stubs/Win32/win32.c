/* Stand-in for the Windows DLLs the module declares: shell32.dll ShellExecuteA and winspool.drv
 * GetDefaultPrinterA/SetDefaultPrinterA. Built as libshell32.so and libwinspool.drv.so beside
 * AutoPrint.dll, where Mono finds them for Lib "shell32.dll" and Lib "winspool.drv".
 * "open" on an .exe starts it under mono and returns once it runs, as Windows does; "print" appends a line to the spool log in
 * the format of stubs/Office/SpoolLog.vb; the default printer is PRINTER, else CUPS's default. */
#define _GNU_SOURCE
#include <errno.h>
#include <fcntl.h>
#include <signal.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sys/stat.h>
#include <sys/wait.h>
#include <unistd.h>

#define SE_ERR_FNF 2
#define SE_ERR_NOASSOC 31

/* The printer's name into out (size n): PRINTER, else `lpstat -d`'s default, else "". */
static void default_printer(char *out, size_t n) {
    const char *env = getenv("PRINTER"), *key = "system default destination: ";
    char line[512];
    out[0] = 0;
    if (env && *env) { snprintf(out, n, "%s", env); return; }
    FILE *p = popen("lpstat -d 2>/dev/null", "r");
    if (!p) return;
    while (fgets(line, sizeof line, p)) {
        char *s = strstr(line, key);
        if (!s) continue;
        s += strlen(key);
        s[strcspn(s, "\r\n")] = 0;
        snprintf(out, n, "%s", s);
    }
    pclose(p);
}

int GetDefaultPrinterA(char *buffer, int *size) {
    char name[512];
    default_printer(name, sizeof name);
    int need = (int)strlen(name) + 1;
    if (!size) return 0;
    if (!buffer || *size < need) { *size = need; return 0; }
    memcpy(buffer, name, need);
    *size = need;
    return 1;
}

int SetDefaultPrinterA(const char *name) {
    if (name && *name) setenv("PRINTER", name, 1); else unsetenv("PRINTER");
    return 1;
}

/* A copy without the quotes and blanks around it, backslashes read as '/'; quotes dropped if all. */
static char *clean(const char *s, int all_quotes) {
    if (!s) s = "";
    while (*s == ' ' || *s == '\t' || *s == '"') s++;
    char *r = strdup(s), *w = r;
    for (char *c = r; *c; c++)
        if (!(all_quotes && *c == '"')) *w++ = (*c == '\\') ? '/' : *c;
    *w = 0;
    while (w > r && (w[-1] == ' ' || w[-1] == '\t' || w[-1] == '"')) *--w = 0;
    return r;
}

static void mkdirs(char *path) {   /* mkdir -p */
    for (char *c = path + 1; *c; c++)
        if (*c == '/') { *c = 0; mkdir(path, 0777); *c = '/'; }
    mkdir(path, 0777);
}

/* <temp>/<sub>, created, with <temp> as Mono's Path.GetTempPath() (TMPDIR, TMP, TEMP, else /tmp). */
static void temp_folder(const char *sub, char *out, size_t n) {
    const char *tmp;
    if (!(tmp = getenv("TMPDIR")) && !(tmp = getenv("TMP")) && !(tmp = getenv("TEMP"))) tmp = "/tmp";
    size_t l = strlen(tmp);
    snprintf(out, n, "%s%s%s", tmp, (l && tmp[l - 1] != '/') ? "/" : "", sub);
    mkdirs(out);
}

/* Same folder as SpoolLog.SpoolFolder: PRINT_SPOOL, else <temp>/print-spool. */
static void spool_folder(char *out, size_t n) {
    const char *dir = getenv("PRINT_SPOOL");
    if (!dir || !*dir) { temp_folder("print-spool", out, n); return; }
    snprintf(out, n, "%s", dir);
    mkdirs(out);
}

static int spool_print(const char *file) {
    char folder[4096], path[4200], printer[512], *line;
    default_printer(printer, sizeof printer);
    spool_folder(folder, sizeof folder);
    snprintf(path, sizeof path, "%s/jobs.log", folder);
    int len = asprintf(&line, "shell32\t%s\t%s\tverb=print\n", printer, file);
    int fd = open(path, O_WRONLY | O_CREAT | O_APPEND | O_CLOEXEC, 0666);
    int ok = len > 0 && fd >= 0 && write(fd, line, len) == len;
    if (fd >= 0) close(fd);
    if (len > 0) free(line);
    return ok ? 42 : SE_ERR_FNF;
}

/* Starts `mono exe param` detached (double fork); returns once the grandchild has exec'd. */
static int start_exe(const char *exe, const char *param, const char *dir) {
    char *argv[] = { "mono", (char *)exe, (char *)param, NULL };
    if (!*param) argv[2] = NULL;
    int fds[2], err = 0;
    if (pipe2(fds, O_CLOEXEC) != 0) return SE_ERR_FNF;
    pid_t pid = fork();
    if (pid == 0) {
        pid_t g = fork();
        if (g == 0) {
            sigset_t none;
            sigemptyset(&none);
            sigprocmask(SIG_SETMASK, &none, NULL);
            close(fds[0]);   /* like Windows without handle inheritance: only 0, 1, 2 go along */
            close_range(3, fds[1] - 1, 0);
            close_range(fds[1] + 1, ~0U, 0);
            if (*dir && chdir(dir) != 0) { /* keep the caller's folder */ }
            execvp(argv[0], argv);
        }
        if (g > 0) _exit(0);
        err = errno;   /* exec or the second fork failed: tell the caller */
        if (write(fds[1], &err, sizeof err) < 0) { /* nothing to do */ }
        _exit(127);
    }
    close(fds[1]);
    if (pid > 0) while (waitpid(pid, NULL, 0) < 0 && errno == EINTR) {}
    ssize_t r;
    while ((r = read(fds[0], &err, sizeof err)) < 0 && errno == EINTR) {}
    close(fds[0]);
    return (pid > 0 && r == 0) ? 42 : SE_ERR_FNF;
}

int ShellExecuteA(int hwnd, const char *operation, const char *file, const char *parameters, const char *directory, int show) {
    (void)hwnd; (void)show;
    char *f = clean(file, 0), *p = clean(parameters, 1), *d = clean(directory, 0);
    const char *op = (operation && *operation) ? operation : "open";
    size_t l = strlen(f);
    int rc;
    if (!*f || access(f, F_OK) != 0) rc = SE_ERR_FNF;
    else if (strcasecmp(op, "print") == 0) rc = spool_print(f);
    else if (strcasecmp(op, "open") == 0 && l > 4 && strcasecmp(f + l - 4, ".exe") == 0) rc = start_exe(f, p, d);
    else rc = SE_ERR_NOASSOC;
    free(f); free(p); free(d);
    return rc;
}
