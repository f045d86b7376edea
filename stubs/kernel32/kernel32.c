/* Stand-in for the two Windows kernel32.dll functions that src/Web/Admin_ServerInfo.aspx.vb
 * declares (GetSystemInfo, GlobalMemoryStatus). kernel32.dll exists only on Windows and cannot be
 * had here; this Linux library fills the Windows structures SYSTEM_INFO and MEMORYSTATUS, with
 * their native layout (pointer-wide addresses, mask and sizes; 16-bit processor level and
 * revision), from sysconf, /proc/cpuinfo, /proc/meminfo and /proc/self/status. The values are
 * what a Windows process of the same width sees: x86-64 (OEM id 9, processor type 8664) or x86
 * (0, 586), and, in a 32-bit process, memory sizes over 4 GB clamped to 0xFFFFFFFF as
 * GlobalMemoryStatus does. Mono loads it as libkernel32.so. */
#include <stdint.h>
#include <stddef.h>
#include <stdio.h>
#include <string.h>
#include <unistd.h>
#include <sys/resource.h>

typedef struct {
    uint32_t dwOemId, dwPageSize;
    void *lpMinimumApplicationAddress, *lpMaximumApplicationAddress;
    uintptr_t dwActiveProcessorMask;
    uint32_t dwNumberOfProcessors, dwProcessorType, dwAllocationGranularity;
    uint16_t wProcessorLevel, wProcessorRevision;
} SYSTEM_INFO;

typedef struct {
    uint32_t dwLength, dwMemoryLoad;
    size_t dwTotalPhys, dwAvailPhys, dwTotalPageFile, dwAvailPageFile, dwTotalVirtual, dwAvailVirtual;
} MEMORYSTATUS;

/* Value of the first line in file that starts with key, number after the ':' (-1 if none). */
static long long field(const char *file, const char *key)
{
    char line[256];
    long long v = -1;
    size_t n = strlen(key);
    FILE *f = fopen(file, "r");
    if (!f) return -1;
    while (fgets(line, sizeof line, f))
        if (strncmp(line, key, n) == 0) {
            char *c = strchr(line, ':');
            if (c && sscanf(c + 1, "%lld", &v) == 1) break;
        }
    fclose(f);
    return v;
}

static size_t clamp(long long v)
{
    return v < 0 ? 0 : (unsigned long long)v > (size_t)-1 ? (size_t)-1 : (size_t)v;
}

void GetSystemInfo(SYSTEM_INFO *p)
{
    long n = sysconf(_SC_NPROCESSORS_ONLN);
    long long family = field("/proc/cpuinfo", "cpu family");
    long long model = field("/proc/cpuinfo", "model\t");
    long long stepping = field("/proc/cpuinfo", "stepping");
    if (n < 1) n = 1;
    memset(p, 0, sizeof *p);
    int wide = sizeof(void *) == 8, bits = wide ? 64 : 32;
    p->dwOemId = wide ? 9 : 0;              /* PROCESSOR_ARCHITECTURE_AMD64 / _INTEL */
    p->dwPageSize = (uint32_t)sysconf(_SC_PAGESIZE);
    p->lpMinimumApplicationAddress = (void *)0x00010000;
    p->lpMaximumApplicationAddress = (void *)(wide ? (uintptr_t)0x7FFFFFFEFFFFULL : 0x7FFEFFFFu);
    p->dwActiveProcessorMask = n >= bits ? (uintptr_t)-1 : ((uintptr_t)1 << n) - 1;
    p->dwNumberOfProcessors = (uint32_t)n;
    p->dwProcessorType = wide ? 8664 : 586; /* PROCESSOR_AMD_X8664 / PROCESSOR_INTEL_PENTIUM */
    p->dwAllocationGranularity = 65536;
    p->wProcessorLevel = family > 0 ? (uint16_t)family : 6;
    p->wProcessorRevision = model >= 0 && stepping >= 0 ? (uint16_t)((model << 8) | stepping) : 0;
}

void GlobalMemoryStatus(MEMORYSTATUS *p)
{
    long long total = field("/proc/meminfo", "MemTotal") * 1024;
    long long avail = field("/proc/meminfo", "MemAvailable") * 1024;
    long long vm = field("/proc/self/status", "VmSize") * 1024;
    long long space = sizeof(void *) == 8 ? 1LL << 47 : 3LL << 30;   /* user address space */
    struct rlimit rl;
    if (getrlimit(RLIMIT_AS, &rl) == 0 && rl.rlim_cur != RLIM_INFINITY
        && (long long)rl.rlim_cur < space)
        space = (long long)rl.rlim_cur;
    if (avail < 0) avail = field("/proc/meminfo", "MemFree") * 1024;
    memset(p, 0, sizeof *p);
    p->dwLength = sizeof *p;
    p->dwMemoryLoad = total > 0 ? (uint32_t)((total - avail) * 100 / total) : 0;
    p->dwTotalPhys = clamp(total);
    p->dwAvailPhys = clamp(avail);
    p->dwTotalPageFile = clamp(field("/proc/meminfo", "SwapTotal") * 1024);
    p->dwAvailPageFile = clamp(field("/proc/meminfo", "SwapFree") * 1024);
    p->dwTotalVirtual = clamp(space);
    p->dwAvailVirtual = clamp(space - (vm > 0 ? vm : 0));
}
