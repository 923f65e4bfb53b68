/*
 * A stand-in for the Windows process API, for running AdvProcess under Mono on Linux.
 * AdvProcess.dll.config maps kernel32, psapi, ntdll, advapi32, shell32 and user32 to this library,
 * which answers the 24 calls AdvProcess makes from this machine's real processes (/proc, kill, ptrace,
 * nice, sched affinity, passwd). Failures return 0 and set errno to the Win32 error code.
 */
#define _GNU_SOURCE
#include <ctype.h>
#include <dirent.h>
#include <dlfcn.h>
#include <elf.h>
#include <errno.h>
#include <pthread.h>
#include <pwd.h>
#include <sched.h>
#include <signal.h>
#include <spawn.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/ptrace.h>
#include <sys/resource.h>
#include <sys/stat.h>
#include <sys/sysinfo.h>
#include <sys/utsname.h>
#include <sys/wait.h>
#include <unistd.h>

#define ERROR_FILE_NOT_FOUND 2
#define ERROR_ACCESS_DENIED 5
#define ERROR_INVALID_HANDLE 6
#define ERROR_NO_MORE_FILES 18
#define ERROR_INVALID_PARAMETER 87
#define ERROR_INSUFFICIENT_BUFFER 122
#define ERROR_PARTIAL_COPY 299

#define PROCESS_TERMINATE 0x1
#define PROCESS_VM_READ 0x10
#define PROCESS_SET_INFORMATION 0x200
#define PROCESS_QUERY (0x400 | 0x1000)
#define PROCESS_ALL_ACCESS 0x1F0FFF

/* The structures as AdvProcess declares them. */
typedef struct { uint16_t Length, MaximumLength; void *Buffer; } UnicodeString;
typedef struct { void *FLink, *BLink; } ListEntry;
typedef struct {
  uint8_t Reserved1[2], BeingDebugged, Reserved2[1];
  void *Reserved3[2], *Ldr, *ProcessParameters;
  uint8_t Reserved4[104];
  void *Reserved5[52], *PostProcessInitRoutine;
  uint8_t Reserved6[128];
  void *Reserved7[1];
  uint32_t SessionId;
} Peb;
typedef struct {
  uint32_t Length, Initialized;
  void *SsHandle;
  ListEntry InLoadOrderModuleList, InMemoryOrderModuleList, InInitializationOrderModuleList;
} PebLdrData;
typedef struct {
  uint8_t Reserved1[16];
  void *Reserved2[10];
  UnicodeString ImagePathName, CommandLine;
} RtlUserProcessParameters;
typedef struct {
  ListEntry InLoadOrderModuleList, InMemoryOrderModuleList, InInitializationOrderModuleList;
  void *DllBase, *EntryPoint;
  uint32_t SizeOfImage;
  UnicodeString FullDllName, BaseDllName;
  uint32_t Flags;
  uint16_t LoadCount, TlsIndex;
  ListEntry HashTableEntry;
  uint32_t TimeDateStamp;
} LdrModule;
typedef struct {
  int32_t ExitStatus;
  void *PebBaseAddress;
  uintptr_t AffinityMask;
  uint32_t BasePriority;
  uintptr_t UniqueProcessId, InheritedFromUniqueProcessId;
} ProcessBasicInformation;
typedef struct {
  int32_t dwSize, cntUsage, th32ProcessID;
  void *th32DefaultHeapID;
  int32_t th32ModuleID, cntThreads, th32ParentProcessID, pcPriClassBase, dwFlags;
  char szExeFile[260];
} ProcessEntry32;
typedef struct {
  uint32_t cb, PageFaultCount;
  size_t PeakWorkingSetSize, WorkingSetSize, QuotaPeakPagedPoolUsage, QuotaPagedPoolUsage,
      QuotaPeakNonPagedPoolUsage, QuotaNonPagedPoolUsage, PagefileUsage, PeakPagefileUsage, PrivateUsage;
} ProcessMemoryCountersEx;
typedef struct {
  uint32_t cb;
  size_t CommitTotal, CommitLimit, CommitPeak, PhysicalTotal, PhysicalAvailable, SystemCache, KernelTotal,
      KernelPaged, KernelNonpaged, PageSize;
  uint32_t HandleCount, ProcessCount, ThreadCount;
} PerformanceInformation;
typedef struct {
  uint16_t wProcessorArchitecture, wReserved;
  uint32_t dwPageSize;
  void *lpMinimumApplicationAddress, *lpMaximumApplicationAddress;
  uintptr_t dwActiveProcessorMask;
  uint32_t dwNumberOfProcessors, dwProcessorType, dwAllocationGranularity;
  uint16_t wProcessorLevel, wProcessorRevision;
} SystemInfo;
typedef struct { void *Process, *Thread; uint32_t Id, ThreadId; } ProcessInformation;
typedef struct { void *Sid; uint32_t Attributes; } TokenUser;
typedef struct { uint8_t Revision, SubAuthorityCount, IdentifierAuthority[6]; uint32_t SubAuthority[2]; } UnixSid;
typedef struct { void *hIcon, *iIcon; uint32_t Attributes; char DisplayName[260], TypeName[80]; } SHFileInfo;

static pthread_mutex_t lock = PTHREAD_RECURSIVE_MUTEX_INITIALIZER_NP;
#define ENTER pthread_mutex_lock(&lock)
#define LEAVE(v) do { pthread_mutex_unlock(&lock); return (v); } while (0)
#define FAIL(code) do { pthread_mutex_unlock(&lock); errno = (code); return 0; } while (0)

/* ---- /proc readers ---- */

typedef struct { int pid, ppid, threads, nice; char state, comm[64]; } ProcStat;

static int read_file(const char *path, char *buf, size_t size) {
  FILE *f = fopen(path, "r");
  if (!f) return -1;
  size_t n = fread(buf, 1, size - 1, f);
  fclose(f);
  buf[n] = 0;
  return (int)n;
}

static int read_stat(int pid, ProcStat *st, unsigned long *minflt, unsigned long *majflt) {
  char path[64], buf[1024];
  snprintf(path, sizeof path, "/proc/%d/stat", pid);
  if (read_file(path, buf, sizeof buf) <= 0) return 0;
  char *open = strchr(buf, '('), *close = strrchr(buf, ')');
  if (!open || !close) return 0;
  memset(st, 0, sizeof *st);
  st->pid = pid;
  snprintf(st->comm, sizeof st->comm, "%.*s", (int)(close - open - 1), open + 1);
  unsigned long mn, mj;
  long nice, threads;
  if (sscanf(close + 2, "%c %d %*d %*d %*d %*d %*u %lu %*u %lu %*u %*u %*u %*d %*d %*d %ld %ld",
             &st->state, &st->ppid, &mn, &mj, &nice, &threads) != 6) return 0;
  st->nice = (int)nice;
  st->threads = (int)threads;
  if (minflt) *minflt = mn;
  if (majflt) *majflt = mj;
  return 1;
}

/* Running: listed in /proc and not exited (a zombie has exited). */
static int running(int pid) {
  ProcStat st;
  return pid > 0 && read_stat(pid, &st, NULL, NULL) && st.state != 'Z' && st.state != 'X';
}

static long status_field(int pid, const char *name) {
  char path[64], buf[4096];
  snprintf(path, sizeof path, "/proc/%d/status", pid);
  if (read_file(path, buf, sizeof buf) <= 0) return -1;
  size_t len = strlen(name);
  for (char *line = buf; line && *line; line = strchr(line, '\n') ? strchr(line, '\n') + 1 : NULL)
    if (!strncmp(line, name, len) && line[len] == ':') return atol(line + len + 1);
  return -1;
}

static int exe_path(int pid, char *buf, size_t size) {
  char path[64];
  snprintf(path, sizeof path, "/proc/%d/exe", pid);
  ssize_t n = readlink(path, buf, size - 1);
  if (n <= 0) return 0;
  buf[n] = 0;
  return 1;
}

static const char *base_name(const char *path) {
  const char *slash = strrchr(path, '/');
  return slash ? slash + 1 : path;
}

/* Reads a file's ELF header: its class (1 = 32-bit, 2 = 64-bit), type and entry. */
static int elf_header(const char *path, int *cls, int *type, uint64_t *entry) {
  unsigned char h[64];
  struct stat sb;
  if (stat(path, &sb) != 0 || !S_ISREG(sb.st_mode)) return 0;
  FILE *f = fopen(path, "rb");
  if (!f) return 0;
  size_t n = fread(h, 1, sizeof h, f);
  fclose(f);
  if (n < 52 || memcmp(h, ELFMAG, SELFMAG)) return 0;
  *cls = h[EI_CLASS];
  if (*cls == ELFCLASS64 && n >= sizeof(Elf64_Ehdr)) {
    *type = ((Elf64_Ehdr *)h)->e_type;
    *entry = ((Elf64_Ehdr *)h)->e_entry;
  } else {
    Elf32_Ehdr e;
    memcpy(&e, h, sizeof e);
    *type = e.e_type;
    *entry = e.e_entry;
  }
  return 1;
}

/* Our own children, reaped once they have exited. */
static int *children, nchildren;

static void reap_children(void) {
  for (int i = 0; i < nchildren; i++)
    if (waitpid(children[i], NULL, WNOHANG) != 0) children[i--] = children[--nchildren];
}

/* ---- Handles: small multiples of 4 ---- */

enum { H_FREE, H_PROCESS, H_SNAPSHOT, H_TOKEN };
typedef struct {
  int kind, pid, access, uid, index, count;
  ProcessEntry32 *entries;
} Handle;
static Handle *handles;
static int nhandles;

static void *new_handle(int kind, int pid, int access) {
  int i = 0;
  while (i < nhandles && handles[i].kind != H_FREE) i++;
  if (i == nhandles) {
    handles = realloc(handles, (nhandles = nhandles * 2 + 16) * sizeof *handles);
    memset(handles + i, 0, (nhandles - i) * sizeof *handles);
  }
  handles[i] = (Handle){kind, pid, access};
  return (void *)(intptr_t)((i + 1) * 4);
}

static Handle *get_handle(void *h, int kind) {
  intptr_t v = (intptr_t)h;
  if (v <= 0 || v % 4 || v / 4 > nhandles || handles[v / 4 - 1].kind != kind) return NULL;
  return &handles[v / 4 - 1];
}

/* A process handle holding Right; else NULL with the error code in *err. */
static Handle *process_handle(void *h, int right, int *err) {
  Handle *p = get_handle(h, H_PROCESS);
  if (!p) *err = ERROR_INVALID_HANDLE;
  else if ((p->access & PROCESS_ALL_ACCESS) != PROCESS_ALL_ACCESS && !(p->access & right)) {
    *err = ERROR_ACCESS_DENIED;
    p = NULL;
  }
  return p;
}

int CloseHandle(void *h) {
  ENTER;
  Handle *p = NULL;
  for (int kind = H_PROCESS; kind <= H_TOKEN && !p; kind++) p = get_handle(h, kind);
  if (!p) FAIL(ERROR_INVALID_HANDLE);
  free(p->entries);
  memset(p, 0, sizeof *p);
  LEAVE(1);
}

void *OpenProcess(int access, int inherit, uint32_t pid) {
  ENTER;
  reap_children();
  if (!running((int)pid)) FAIL(ERROR_INVALID_PARAMETER);
  LEAVE(new_handle(H_PROCESS, (int)pid, access));
}

/* ---- Snapshots ---- */

/* Priority classes stand for nice values. */
static const struct { int cls, nice, base; } classes[] = {
    {0x100, -20, 24}, {0x80, -10, 13}, {0x8000, -5, 10}, {0x20, 0, 8}, {0x4000, 10, 6}, {0x40, 19, 4}};

static int class_of_nice(int nice) {
  int i = 5;
  while (i > 0 && nice < classes[i].nice) i--;
  return i;
}

/* Calls Visit for every running process in /proc. */
static void each_process(void (*visit)(ProcStat *, void *), void *arg) {
  DIR *d = opendir("/proc");
  struct dirent *e;
  ProcStat st;
  while (d && (e = readdir(d)))
    if (isdigit((unsigned char)e->d_name[0]) && read_stat(atoi(e->d_name), &st, NULL, NULL) &&
        st.state != 'Z' && st.state != 'X')
      visit(&st, arg);
  if (d) closedir(d);
}

static void add_entry(ProcStat *st, void *arg) {
  Handle *s = arg;
  if (s->count % 64 == 0) s->entries = realloc(s->entries, (s->count + 64) * sizeof *s->entries);
  ProcessEntry32 *pe = &s->entries[s->count++];
  char exe[4096];
  memset(pe, 0, sizeof *pe);
  pe->dwSize = sizeof *pe;
  pe->th32ProcessID = st->pid;
  pe->cntThreads = st->threads;
  pe->th32ParentProcessID = st->ppid;
  pe->pcPriClassBase = classes[class_of_nice(st->nice)].base;
  snprintf(pe->szExeFile, sizeof pe->szExeFile, "%.259s", exe_path(st->pid, exe, sizeof exe) ? base_name(exe) : st->comm);
}

int CreateToolhelp32Snapshot(int flags, int pid) {
  ENTER;
  if (!(flags & 2)) FAIL(ERROR_INVALID_PARAMETER);
  reap_children();
  void *h = new_handle(H_SNAPSHOT, 0, 0);
  each_process(add_entry, get_handle(h, H_SNAPSHOT));
  LEAVE((int)(intptr_t)h);
}

static int next_entry(void *h, ProcessEntry32 *pe, int first) {
  ENTER;
  Handle *s = get_handle(h, H_SNAPSHOT);
  if (!s) FAIL(ERROR_INVALID_HANDLE);
  if (pe->dwSize != sizeof *pe) FAIL(ERROR_INVALID_PARAMETER);
  if (first) s->index = 0;
  if (s->index >= s->count) FAIL(ERROR_NO_MORE_FILES);
  *pe = s->entries[s->index++];
  LEAVE(1);
}

int Process32First(void *h, ProcessEntry32 *pe) { return next_entry(h, pe, 1); }
int Process32Next(void *h, ProcessEntry32 *pe) { return next_entry(h, pe, 0); }

/* ---- Ending, priority, affinity, memory ---- */

int TerminateProcess(void *h, uint32_t exit_code) {
  ENTER;
  int err;
  Handle *p = process_handle(h, PROCESS_TERMINATE, &err);
  if (!p) FAIL(err);
  if (kill(p->pid, SIGKILL) != 0) FAIL(errno == EPERM ? ERROR_ACCESS_DENIED : ERROR_INVALID_PARAMETER);
  LEAVE(1);
}

int GetPriorityClass(void *h) {
  ENTER;
  int err;
  Handle *p = process_handle(h, PROCESS_QUERY, &err);
  if (!p) FAIL(err);
  errno = 0;
  int nice = getpriority(PRIO_PROCESS, p->pid);
  if (nice == -1 && errno) FAIL(ERROR_INVALID_PARAMETER);
  LEAVE(classes[class_of_nice(nice)].cls);
}

/* Nice is per thread on Linux, so every thread of the process gets it. */
int SetPriorityClass(void *h, int cls) {
  ENTER;
  int err, i = 0;
  Handle *p = process_handle(h, PROCESS_SET_INFORMATION, &err);
  if (!p) FAIL(err);
  while (i < 6 && classes[i].cls != cls) i++;
  if (i == 6) FAIL(ERROR_INVALID_PARAMETER);
  char path[64];
  snprintf(path, sizeof path, "/proc/%d/task", p->pid);
  DIR *d = opendir(path);
  struct dirent *e;
  int done = 0;
  while (d && (e = readdir(d)))
    if (isdigit((unsigned char)e->d_name[0])) {
      if (setpriority(PRIO_PROCESS, atoi(e->d_name), classes[i].nice) != 0) {
        err = errno;
        closedir(d);
        FAIL(err == ESRCH ? ERROR_INVALID_PARAMETER : ERROR_ACCESS_DENIED);
      }
      done = 1;
    }
  if (d) closedir(d);
  if (!done) FAIL(ERROR_INVALID_PARAMETER);
  LEAVE(1);
}

#define MASK_BITS (int)(8 * sizeof(uintptr_t))

/* The pointer-sized low bits of a process's affinity; 0 when it can't be read. */
static int affinity_mask(int pid, uintptr_t *mask) {
  cpu_set_t set;
  *mask = 0;
  if (sched_getaffinity(pid, sizeof set, &set) != 0) return 0;
  for (int i = 0; i < MASK_BITS; i++)
    if (CPU_ISSET(i, &set)) *mask |= (uintptr_t)1 << i;
  return 1;
}

int GetProcessAffinityMask(void *h, uintptr_t *process_mask, uintptr_t *system_mask) {
  ENTER;
  int err, cpus = get_nprocs();
  uintptr_t pm;
  Handle *p = process_handle(h, PROCESS_QUERY, &err);
  if (!p) FAIL(err);
  if (!affinity_mask(p->pid, &pm)) FAIL(ERROR_INVALID_PARAMETER);
  *process_mask = pm;
  *system_mask = cpus >= MASK_BITS ? UINTPTR_MAX : ((uintptr_t)1 << cpus) - 1;
  LEAVE(1);
}

int GetProcessMemoryInfo(void *h, ProcessMemoryCountersEx *pmc, int size) {
  ENTER;
  int err;
  Handle *p = process_handle(h, PROCESS_QUERY, &err);
  if (!p) FAIL(err);
  if (size != sizeof *pmc) FAIL(ERROR_INVALID_PARAMETER);
  ProcStat st;
  unsigned long minflt, majflt;
  if (!read_stat(p->pid, &st, &minflt, &majflt)) FAIL(ERROR_INVALID_PARAMETER);
  long rss = status_field(p->pid, "VmRSS"), hwm = status_field(p->pid, "VmHWM"),
       anon = status_field(p->pid, "RssAnon");
  memset(pmc, 0, sizeof *pmc);
  pmc->cb = sizeof *pmc;
  pmc->PageFaultCount = (uint32_t)(minflt + majflt);
  pmc->WorkingSetSize = rss > 0 ? (size_t)rss * 1024 : 0;
  pmc->PeakWorkingSetSize = hwm > 0 ? (size_t)hwm * 1024 : 0;
  pmc->PrivateUsage = pmc->PagefileUsage = anon > 0 ? (size_t)anon * 1024 : 0;
  LEAVE(1);
}

static void count_process(ProcStat *st, void *arg) {
  PerformanceInformation *pi = arg;
  pi->ProcessCount++;
  pi->ThreadCount += st->threads;
}

int GetPerformanceInfo(PerformanceInformation *pi, uint32_t size) {
  if (size != sizeof *pi) {
    errno = ERROR_INVALID_PARAMETER;
    return 0;
  }
  struct sysinfo si;
  sysinfo(&si);
  long page = sysconf(_SC_PAGESIZE);
  memset(pi, 0, sizeof *pi);
  pi->cb = sizeof *pi;
  pi->PageSize = (size_t)page;
  pi->PhysicalTotal = (size_t)((unsigned long long)si.totalram * si.mem_unit / page);
  pi->PhysicalAvailable = (size_t)((unsigned long long)si.freeram * si.mem_unit / page);
  each_process(count_process, pi);
  return 1;
}

/* ---- The machine ---- */

static int machine_arch(void) {
  struct utsname u;
  uname(&u);
  if (!strcmp(u.machine, "x86_64")) return 9;
  if (u.machine[0] == 'i' && !strcmp(u.machine + 2, "86")) return 0;
  if (!strcmp(u.machine, "aarch64")) return 12;
  if (!strncmp(u.machine, "arm", 3)) return 5;
  return 0xFFFF;
}

void GetNativeSystemInfo(SystemInfo *si) {
  memset(si, 0, sizeof *si);
  si->wProcessorArchitecture = (uint16_t)machine_arch();
  si->dwPageSize = (uint32_t)sysconf(_SC_PAGESIZE);
  si->dwNumberOfProcessors = (uint32_t)get_nprocs();
}

int IsWow64Process(void *h, int *wow64) {
  ENTER;
  int err, cls, type, arch = machine_arch();
  uint64_t entry;
  Handle *p = process_handle(h, PROCESS_QUERY, &err);
  if (!p) FAIL(err);
  char path[64];
  snprintf(path, sizeof path, "/proc/%d/exe", p->pid);
  *wow64 = (arch == 9 || arch == 12) && elf_header(path, &cls, &type, &entry) && cls == ELFCLASS32;
  LEAVE(1);
}

int GetWindowsDirectory(char *buf, int size) {
  const char *dir = getenv("windir") ? getenv("windir") : "/";
  int len = (int)strlen(dir);
  if (len >= size) return len + 1;
  memcpy(buf, dir, len + 1);
  return len;
}

/* ---- Owner: the token stands for the process's real uid ---- */

int OpenProcessToken(void *h, int access, void **token) {
  ENTER;
  int err;
  Handle *p = process_handle(h, PROCESS_QUERY, &err);
  if (!p) FAIL(err);
  long uid = status_field(p->pid, "Uid");
  if (uid < 0) FAIL(ERROR_INVALID_PARAMETER);
  *token = new_handle(H_TOKEN, p->pid, access);
  get_handle(*token, H_TOKEN)->uid = (int)uid;
  LEAVE(1);
}

/* TokenUser: a TOKEN_USER whose Sid points at S-1-22-1-UID in the same buffer. */
int GetTokenInformation(void *token, int cls, void *buf, int len, int *ret_len) {
  ENTER;
  Handle *t = get_handle(token, H_TOKEN);
  if (!t) FAIL(ERROR_INVALID_HANDLE);
  if (cls != 1) FAIL(ERROR_INVALID_PARAMETER);
  *ret_len = sizeof(TokenUser) + sizeof(UnixSid);
  if (!buf || len < *ret_len) FAIL(ERROR_INSUFFICIENT_BUFFER);
  UnixSid *sid = (UnixSid *)((char *)buf + sizeof(TokenUser));
  *sid = (UnixSid){1, 2, {0, 0, 0, 0, 0, 22}, {1, (uint32_t)t->uid}};
  *(TokenUser *)buf = (TokenUser){sid, 0};
  LEAVE(1);
}

int LookupAccountSid(const char *system, UnixSid *sid, char *name, uint32_t *name_len, char *domain,
                     uint32_t *domain_len, int *use) {
  static const uint8_t unix_users[6] = {0, 0, 0, 0, 0, 22};
  if (!sid || sid->Revision != 1 || sid->SubAuthorityCount != 2 || memcmp(sid->IdentifierAuthority, unix_users, 6) ||
      sid->SubAuthority[0] != 1) {
    errno = ERROR_INVALID_PARAMETER;
    return 0;
  }
  char user[256], host[256] = "";
  struct passwd pw, *found = NULL;
  char pwbuf[4096];
  getpwuid_r(sid->SubAuthority[1], &pw, pwbuf, sizeof pwbuf, &found);
  if (found) snprintf(user, sizeof user, "%s", pw.pw_name);
  else snprintf(user, sizeof user, "%u", sid->SubAuthority[1]);
  gethostname(host, sizeof host - 1);
  uint32_t ul = (uint32_t)strlen(user), dl = (uint32_t)strlen(host);
  if (*name_len <= ul || *domain_len <= dl) {
    *name_len = ul + 1;
    *domain_len = dl + 1;
    errno = ERROR_INSUFFICIENT_BUFFER;
    return 0;
  }
  memcpy(name, user, ul + 1);
  memcpy(domain, host, dl + 1);
  *name_len = ul;
  *domain_len = dl;
  *use = 1;
  return 1;
}

/* ---- The PEB mirror: one PEB per pid, kept at its address, and one block that each query
   rebuilds from /proc with what the PEB points to ---- */

typedef struct { int pid; char *base; size_t size; Peb *peb; } Mirror;
static Mirror *mirrors;
static int nmirrors;

typedef struct { char path[4096]; uintptr_t low, high; } Mapped;

/* UTF-8 to UTF-16 with a null at the end; returns the code units written, null left out. */
static size_t to_utf16(const char *s, uint16_t *out, size_t max) {
  size_t n = 0;
  const unsigned char *p = (const unsigned char *)s;
  while (*p && n + 3 < max) {
    uint32_t c = *p++;
    int more = c >= 0xF0 ? 3 : c >= 0xE0 ? 2 : c >= 0xC0 ? 1 : 0;
    if (more) c &= 0x3F >> more;
    while (more-- && (*p & 0xC0) == 0x80) c = (c << 6) | (*p++ & 0x3F);
    if (c >= 0x10000) {
      out[n++] = (uint16_t)(0xD800 + ((c - 0x10000) >> 10));
      out[n++] = (uint16_t)(0xDC00 + (c & 0x3FF));
    } else out[n++] = (uint16_t)c;
  }
  out[n] = 0;
  return n;
}

/* The string area follows the structures; each string is placed there in turn. */
static void put_string(UnicodeString *us, const char *s, char **cursor) {
  size_t n = to_utf16(s, (uint16_t *)*cursor, 32767);
  us->Length = (uint16_t)(n * 2);
  us->MaximumLength = (uint16_t)(n * 2 + 2);
  us->Buffer = *cursor;
  *cursor += (n * 2 + 2 + 7) & ~(size_t)7;
}

static char *read_cmdline(int pid) {
  char path[64];
  snprintf(path, sizeof path, "/proc/%d/cmdline", pid);
  FILE *f = fopen(path, "r");
  if (!f) return NULL;
  size_t cap = 4096, len = 0, n;
  char *raw = malloc(cap);
  while ((n = fread(raw + len, 1, cap - len, f)) > 0)
    if ((len += n) == cap) raw = realloc(raw, cap *= 2);
  fclose(f);
  raw[len] = 0;
  /* An empty argument becomes "" and a space: three bytes for its one. */
  char *out = malloc(len * 3 + 1), *o = out;
  for (size_t i = 0; i < len; i += strlen(raw + i) + 1) {
    const char *arg = raw + i;
    int quote = strchr(arg, ' ') || !*arg;
    if (o != out) *o++ = ' ';
    if (quote) *o++ = '"';
    o = stpcpy(o, arg);
    if (quote) *o++ = '"';
  }
  *o = 0;
  free(raw);
  return out;
}

/* Every file mapped in /proc/PID/maps with the span of its mappings, the executable first. */
static Mapped *read_maps(int pid, const char *exe, int *count) {
  char path[64], line[4608];
  snprintf(path, sizeof path, "/proc/%d/maps", pid);
  FILE *f = fopen(path, "r");
  Mapped *list = NULL;
  *count = 0;
  if (!f) return NULL;
  while (fgets(line, sizeof line, f)) {
    uintptr_t low, high;
    unsigned long inode;
    int at = 0;
    if (sscanf(line, "%lx-%lx %*s %*s %*s %lu %n", &low, &high, &inode, &at) < 3 || !inode || line[at] != '/') continue;
    line[strcspn(line, "\n")] = 0;
    int i = 0;
    while (i < *count && strcmp(list[i].path, line + at)) i++;
    if (i == *count) {
      list = realloc(list, ++*count * sizeof *list);
      snprintf(list[i].path, sizeof list[i].path, "%s", line + at);
      list[i].low = low;
      list[i].high = high;
    }
    if (low < list[i].low) list[i].low = low;
    if (high > list[i].high) list[i].high = high;
  }
  fclose(f);
  for (int i = 1; i < *count; i++)
    if (!strcmp(list[i].path, exe)) {
      Mapped m = list[i];
      memmove(list + 1, list, i * sizeof *list);
      list[0] = m;
    }
  return list;
}

static Mirror *find_mirror(int pid) {
  for (int i = 0; i < nmirrors; i++)
    if (mirrors[i].pid == pid) return &mirrors[i];
  return NULL;
}

/* Builds the PEB, its loader data, its parameters and the module list of Pid. */
static Peb *build_mirror(int pid) {
  char exe[4096];
  int has_exe = exe_path(pid, exe, sizeof exe), nmods = 0;
  char *cmdline = has_exe ? read_cmdline(pid) : NULL;
  Mapped *mods = has_exe ? read_maps(pid, exe, &nmods) : NULL;
  size_t strings = cmdline ? strlen(cmdline) * 2 + 16 : 0;
  strings += has_exe ? strlen(exe) * 2 + 16 : 0;
  for (int i = 0; i < nmods; i++) strings += strlen(mods[i].path) * 4 + 32;
  size_t size = sizeof(PebLdrData) + sizeof(RtlUserProcessParameters) + (nmods + 1) * sizeof(LdrModule) + strings;
  char *base = calloc(1, size), *cursor = base;
  Mirror *m = find_mirror(pid);
  if (!m) {
    mirrors = realloc(mirrors, ++nmirrors * sizeof *mirrors);
    m = &mirrors[nmirrors - 1];
    *m = (Mirror){pid, NULL, 0, malloc(sizeof(Peb))};
  }
  free(m->base);
  m->base = base;
  m->size = size;
  Peb *peb = memset(m->peb, 0, sizeof(Peb));
  peb->BeingDebugged = status_field(pid, "TracerPid") > 0;
  if (has_exe) {
    PebLdrData *ldr = (PebLdrData *)cursor;
    cursor += sizeof(PebLdrData);
    RtlUserProcessParameters *upp = (RtlUserProcessParameters *)cursor;
    cursor += sizeof(RtlUserProcessParameters);
    LdrModule *table = (LdrModule *)cursor;
    cursor += (nmods + 1) * sizeof(LdrModule);
    peb->Ldr = ldr;
    peb->ProcessParameters = upp;
    ldr->Length = sizeof *ldr;
    ldr->Initialized = 1;
    ldr->InLoadOrderModuleList.FLink = table;
    put_string(&upp->ImagePathName, exe, &cursor);
    put_string(&upp->CommandLine, cmdline ? cmdline : "", &cursor);
    for (int i = 0; i < nmods; i++) {
      int cls, type;
      uint64_t entry = 0;
      LdrModule *m = &table[i];
      m->InLoadOrderModuleList.FLink = &table[i + 1];
      m->InLoadOrderModuleList.BLink = i ? &table[i - 1] : NULL;
      m->DllBase = (void *)mods[i].low;
      m->SizeOfImage = (uint32_t)(mods[i].high - mods[i].low);
      if (elf_header(mods[i].path, &cls, &type, &entry) && entry) m->EntryPoint = (void *)(uintptr_t)(entry + (type == ET_DYN ? mods[i].low : 0));
      m->LoadCount = 1;
      put_string(&m->FullDllName, mods[i].path, &cursor);
      put_string(&m->BaseDllName, base_name(mods[i].path), &cursor);
    }
  }
  free(cmdline);
  free(mods);
  return peb;
}

int NtQueryInformationProcess(void *h, int cls, ProcessBasicInformation *info, int len, int *ret_len) {
  ENTER;
  int err;
  if (cls != 0) LEAVE((int)0xC0000003);
  Handle *p = process_handle(h, PROCESS_QUERY, &err);
  if (!p) LEAVE(err == ERROR_INVALID_HANDLE ? (int)0xC0000008 : (int)0xC0000022);
  if (len < (int)sizeof *info) LEAVE((int)0xC0000004);
  ProcStat st;
  if (!read_stat(p->pid, &st, NULL, NULL) || st.state == 'Z') LEAVE((int)0xC000010A);
  uintptr_t mask;
  affinity_mask(p->pid, &mask);
  memset(info, 0, sizeof *info);
  info->ExitStatus = 259;
  info->PebBaseAddress = build_mirror(p->pid);
  info->AffinityMask = mask;
  info->BasePriority = (uint32_t)classes[class_of_nice(st.nice)].base;
  info->UniqueProcessId = (uintptr_t)p->pid;
  info->InheritedFromUniqueProcessId = (uintptr_t)st.ppid;
  if (ret_len) *ret_len = sizeof *info;
  LEAVE(0);
}

/* Whether Size bytes from A lie in the Len bytes from Base. */
static int within(const char *a, uint32_t size, const char *base, size_t len) {
  return a >= base && a <= base + len && size <= (size_t)(base + len - a);
}

int ReadProcessMemory(void *h, const void *address, void *buf, uint32_t size, intptr_t *read) {
  ENTER;
  int err;
  Handle *p = process_handle(h, PROCESS_VM_READ, &err);
  if (read) *read = 0;
  if (!p) FAIL(err);
  Mirror *m = find_mirror(p->pid);
  const char *a = address;
  if (!m || (!within(a, size, m->base, m->size) && !within(a, size, (char *)m->peb, sizeof(Peb)))) FAIL(ERROR_PARTIAL_COPY);
  memcpy(buf, a, size);
  if (read) *read = (intptr_t)size;
  LEAVE(1);
}

/* ---- Suspend and resume: ptrace attach halts the whole process ---- */

static int *traced, ntraced;

/* Waits for the tracee to stop. Mono's SIGCHLD handler may take the wait status first, so the
   stop is read from /proc as well. */
static int wait_stop(int pid) {
  ProcStat st;
  for (int i = 0; i < 500; i++) {
    waitpid(pid, NULL, WNOHANG | __WALL);
    if (read_stat(pid, &st, NULL, NULL) && (st.state == 't' || st.state == 'T')) return 1;
    usleep(10000);
  }
  return 0;
}

int DebugActiveProcess(uint32_t pid) {
  ENTER;
  if (!running((int)pid)) FAIL(ERROR_INVALID_PARAMETER);
  if (status_field((int)pid, "TracerPid") > 0) FAIL(ERROR_ACCESS_DENIED);
  if (ptrace(PTRACE_ATTACH, pid, 0, 0) != 0) FAIL(errno == ESRCH ? ERROR_INVALID_PARAMETER : ERROR_ACCESS_DENIED);
  /* The attach stops one thread; delivering its SIGSTOP stops every thread of the process. */
  if (!wait_stop((int)pid) || ptrace(PTRACE_CONT, pid, 0, SIGSTOP) != 0 || !wait_stop((int)pid)) {
    ptrace(PTRACE_DETACH, pid, 0, 0);
    kill((int)pid, SIGCONT);
    FAIL(ERROR_ACCESS_DENIED);
  }
  traced = realloc(traced, ++ntraced * sizeof *traced);
  traced[ntraced - 1] = (int)pid;
  LEAVE(1);
}

int DebugActiveProcessStop(uint32_t pid) {
  ENTER;
  int i = 0;
  while (i < ntraced && traced[i] != (int)pid) i++;
  if (i == ntraced) FAIL(ERROR_INVALID_PARAMETER);
  int ok = ptrace(PTRACE_DETACH, pid, 0, 0) == 0;
  kill((int)pid, SIGCONT);
  if (!ok) FAIL(ERROR_INVALID_PARAMETER);
  traced[i] = traced[--ntraced];
  LEAVE(1);
}

/* ---- Starting a program ---- */

/* Splits a command line into arguments; double quotes group. */
static char **split_args(const char *cmd, char *buf) {
  char **argv = calloc(strlen(cmd) / 2 + 2, sizeof *argv);
  int argc = 0;
  while (*cmd) {
    while (*cmd == ' ' || *cmd == '\t') cmd++;
    if (!*cmd) break;
    argv[argc++] = buf;
    int quoted = 0;
    while (*cmd && (quoted || (*cmd != ' ' && *cmd != '\t'))) {
      if (*cmd == '"') quoted = !quoted;
      else *buf++ = *cmd;
      cmd++;
    }
    *buf++ = 0;
  }
  return argv;
}

int CreateProcessA(const char *app, const char *cmd, void *pa, void *ta, int inherit, uint32_t flags, void *env,
                   const char *dir, void *startup_info, ProcessInformation *pi) {
  if (!startup_info || !pi || ((!app || !*app) && (!cmd || !*cmd))) {
    errno = ERROR_INVALID_PARAMETER;
    return 0;
  }
  const char *line = cmd && *cmd ? cmd : app;
  char *buf = malloc(strlen(line) + 1);
  char **argv = split_args(line, buf);
  posix_spawn_file_actions_t actions;
  posix_spawnattr_t attr;
  sigset_t all, none;
  sigfillset(&all);
  sigemptyset(&none);
  posix_spawn_file_actions_init(&actions);
  if (dir && *dir) posix_spawn_file_actions_addchdir_np(&actions, dir);
  posix_spawnattr_init(&attr);
  posix_spawnattr_setflags(&attr, POSIX_SPAWN_SETSIGDEF | POSIX_SPAWN_SETSIGMASK);
  posix_spawnattr_setsigdefault(&attr, &all);
  posix_spawnattr_setsigmask(&attr, &none);
  pid_t pid;
  int rc = app && *app ? posix_spawn(&pid, app, &actions, &attr, argv, environ)
                       : posix_spawnp(&pid, argv[0], &actions, &attr, argv, environ);
  posix_spawn_file_actions_destroy(&actions);
  posix_spawnattr_destroy(&attr);
  free(argv);
  free(buf);
  if (rc != 0) {
    errno = ERROR_FILE_NOT_FOUND;
    return 0;
  }
  ENTER;
  children = realloc(children, ++nchildren * sizeof *children);
  children[nchildren - 1] = pid;
  pi->Process = new_handle(H_PROCESS, pid, PROCESS_ALL_ACCESS);
  pi->Thread = new_handle(H_PROCESS, pid, PROCESS_ALL_ACCESS);
  pi->Id = pi->ThreadId = (uint32_t)pid;
  LEAVE(1);
}

/* ---- Shell icon: a blank 16x16 placeholder, a GDI+ bitmap as Mono takes icon handles ---- */

/* A function of libgdiplus, Mono's GDI+; NULL when it can't be had. */
static void *gdiplus_fn(const char *name) {
  void *gdiplus = dlopen("libgdiplus.so.0", RTLD_LAZY);
  return gdiplus ? dlsym(gdiplus, name) : NULL;
}

int SHGetFileInfoA(const char *path, int attributes, SHFileInfo *info, int size, int flags) {
  struct stat sb;
  if (!path || stat(path, &sb) != 0) {
    errno = ERROR_FILE_NOT_FOUND;
    return 0;
  }
  if (size < (int)sizeof *info) {
    errno = ERROR_INVALID_PARAMETER;
    return 0;
  }
  void *bitmap = NULL;
  int (*create)(int, int, int, int, void *, void **) = gdiplus_fn("GdipCreateBitmapFromScan0");
  int (*startup)(uintptr_t *, void *, void *) = gdiplus_fn("GdiplusStartup");
  struct { uint32_t version; void *callback; int suppress_thread, suppress_codecs; } input = {1, NULL, 0, 0};
  uintptr_t token;
  int status = create ? create(16, 16, 0, 0x26200A, NULL, &bitmap) : -1;
  /* 18: GDI+ not started yet, when no System.Drawing call came first. */
  if (status == 18 && startup && startup(&token, &input, NULL) == 0) status = create(16, 16, 0, 0x26200A, NULL, &bitmap);
  if (status != 0) {
    errno = ERROR_FILE_NOT_FOUND;
    return 0;
  }
  memset(info, 0, sizeof *info);
  info->hIcon = bitmap;
  snprintf(info->DisplayName, sizeof info->DisplayName, "%s", base_name(path));
  return 1;
}

/* DestroyIcon (user32): frees the GDI+ bitmap that SHGetFileInfoA gave as the icon. */
int DestroyIcon(void *icon) {
  int (*dispose)(void *) = gdiplus_fn("GdipDisposeImage");
  if (!icon || !dispose || dispose(icon) != 0) {
    errno = ERROR_INVALID_HANDLE;
    return 0;
  }
  return 1;
}
