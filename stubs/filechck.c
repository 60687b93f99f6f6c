/*
 * Stand-in for filechck.dll, the outside vendor's Windows licence library that clsProductActivation
 * wraps: the same 16 entry points, built as libfilechck.so so that Mono finds it under the name
 * filechck.dll. It is a licence library that never grants a licence: no key, code, setting or date
 * makes it authorise anything, and it contacts no other machine.
 */
#include <stdio.h>
#include <stdlib.h>
#include <unistd.h>

#define CPROT_OK 0
#define CPROT_MISSING_PARM -1
#define CPROT_BAD_PARM -2
#define CPROT_BAD_UNLOCK_CODE -3
#define CPROT_PRODUCT_NOT_AUTHORIZED -4
#define CPROT_LICENSE_NUMBER_NOT_AUTHORIZED -69
#define CPROT_NEVER_AUTHORIZED 0

static int missing(const char *text) { return text == NULL || *text == '\0'; }

/* 593, or FILECHCK_VERSION when it is set. */
int ReturnVersion(void)
{
    const char *version = getenv("FILECHCK_VERSION");
    return version ? atoi(version) : 593;
}

/* An FNV-1a hash of this machine's id, or of its host name where it has none. */
int GetComputerID(char *computerID)
{
    char text[256] = "";
    unsigned long long hash = 14695981039346656037ULL;
    FILE *file = fopen("/etc/machine-id", "r");

    if (file == NULL || fgets(text, sizeof text, file) == NULL)
        gethostname(text, sizeof text - 1);
    if (file != NULL)
        fclose(file);
    for (const char *p = text; *p; p++)
        hash = (hash ^ (unsigned char)*p) * 1099511628211ULL;
    sprintf(computerID, "%04llX-%04llX-%04llX-%04llX", hash >> 48, (hash >> 32) & 0xFFFF,
            (hash >> 16) & 0xFFFF, hash & 0xFFFF);
    return CPROT_OK;
}

/* The activation host is this machine. */
int GetHostName(char *hostName)
{
    sprintf(hostName, "localhost");
    return CPROT_OK;
}

int AuditLicense(int *state)
{
    *state = CPROT_NEVER_AUTHORIZED;
    return CPROT_PRODUCT_NOT_AUTHORIZED;
}

/* No date set. */
int ViewExpirationDate(int *month, int *day, int *year)
{
    *month = *day = *year = 0;
    return CPROT_OK;
}

/* Both declarations bind here, one with a counter and one without: the counter is not touched. */
int ViewUses(void) { return 0; }

int GetActivationMethod(void) { return 0; }

int UsesLicenseCertificate(void) { return 0; }

int EnterAuthenticationInformation(const char *user, const char *password)
{
    return missing(user) ? CPROT_MISSING_PARM : CPROT_OK;
}

int InstallLicense(const char *unlockCode)
{
    return missing(unlockCode) ? CPROT_MISSING_PARM : CPROT_BAD_UNLOCK_CODE;
}

int InternetActivate(const char *licenseCode, const char *proxy, int portNumber)
{
    if (missing(licenseCode))
        return CPROT_MISSING_PARM;
    if (portNumber > 0 && missing(proxy))
        return CPROT_BAD_PARM;
    return CPROT_LICENSE_NUMBER_NOT_AUTHORIZED;
}

/* No licence to return, export, remove or show. */
int ReturnLicense(const char *licenseCode, const char *proxy, int portNumber)
{
    return missing(licenseCode) ? CPROT_MISSING_PARM : CPROT_PRODUCT_NOT_AUTHORIZED;
}

int ExportLicense(const char *licenseNumber, char *exportCode)
{
    return missing(licenseNumber) ? CPROT_MISSING_PARM : CPROT_PRODUCT_NOT_AUTHORIZED;
}

int RemoveLicense(char *removalCode) { return CPROT_PRODUCT_NOT_AUTHORIZED; }

int DisplayInstallationID(char *installationID) { return CPROT_PRODUCT_NOT_AUTHORIZED; }
