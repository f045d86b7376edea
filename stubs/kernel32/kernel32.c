/* Stand-in for the two Windows kernel32.dll functions that src/Web/Admin_ServerInfo.aspx.vb
 * declares (GetSystemInfo, GlobalMemoryStatus). kernel32.dll exists only on Windows and cannot be
 * had here; this Linux library fills the page's own structures (CPU_INFO: ten UInt32 fields;
 * MEMORY_INFO: eight UInt32 fields, in declaration order, no padding) from sysconf, /proc/cpuinfo,
 * /proc/meminfo and /proc/self/status. The 32-bit fields show what a 32-bit Windows process sees:
 * x86 architecture (OEM id 0, processor type 586), 32-bit address limits, and memory sizes
 * over 4 GB clamped to 0xFFFFFFFF, as GlobalMemoryStatus does. Mono loads it as libkernel32.so. */
#include <stdint.h>
#include <stdio.h>
#include <string.h>
#include <unistd.h>
#include <sys/resource.h>

typedef struct {
    uint32_t dwOemId, dwPageSize, lpMinAppAddress, lpMaxAppAddress, dwActiveProcessorMask,
             dwNumberOfProcessors, dwProcessorType, dwAllocationGranularity,
             wProcessorLevel, wProcessorRevision;
} CPU_INFO;

typedef struct {
    uint32_t dwLength, dwMemoryLoad, dwTotalPhys, dwAvailPhys, dwTotalPageFile, dwAvailPageFile,
             dwTotalVirtual, dwAvailVirtual;
} MEMORY_INFO;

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

static uint32_t clamp(long long v)
{
    return v < 0 ? 0 : v > 0xFFFFFFFFLL ? 0xFFFFFFFFu : (uint32_t)v;
}

void GetSystemInfo(CPU_INFO *p)
{
    long n = sysconf(_SC_NPROCESSORS_ONLN);
    long long family = field("/proc/cpuinfo", "cpu family");
    long long model = field("/proc/cpuinfo", "model\t");
    long long stepping = field("/proc/cpuinfo", "stepping");
    if (n < 1) n = 1;
    memset(p, 0, sizeof *p);
    p->dwOemId = 0;                         /* PROCESSOR_ARCHITECTURE_INTEL */
    p->dwPageSize = (uint32_t)sysconf(_SC_PAGESIZE);
    p->lpMinAppAddress = 0x00010000u;
    p->lpMaxAppAddress = 0x7FFEFFFFu;
    p->dwActiveProcessorMask = n >= 32 ? 0xFFFFFFFFu : (1u << n) - 1;
    p->dwNumberOfProcessors = (uint32_t)n;
    p->dwProcessorType = 586;               /* PROCESSOR_INTEL_PENTIUM */
    p->dwAllocationGranularity = 65536;
    p->wProcessorLevel = family > 0 ? (uint32_t)family : 6;
    p->wProcessorRevision = model >= 0 && stepping >= 0 ? (uint32_t)((model << 8) | stepping) : 0;
}

void GlobalMemoryStatus(MEMORY_INFO *p)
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
