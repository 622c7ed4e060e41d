/*
 * Stand-in for the mark-sheet reader's driver (SkDvSr3500Img.dll) and its OMR API (OMRAPI.dll).
 * No reader exists here: this small library plays the device from files, so that the sample
 * program's jobs run. It is built as libSkDvSr3500Img.so, and libOMRAPI.so is a link to the same
 * file, so both names reach one device state.
 *
 * SKDV_HOPPER names a folder; each subfolder is one sheet, fed in name order. A sheet folder may
 * hold front.csv and back.csv (mark grids), front.bmp and back.bmp (face images) and barcodes.txt
 * (one barcode a line: type letter, a space, the data). SKDV_OPTION (hex) gives the option bits.
 * Only the calls that the program makes are here; the structures mirror SkDvSr3500Prm.
 */
#include <dirent.h>
#include <pthread.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>

#define SKIO_STS_SUCCESS      0x00000000u
#define SKIO_STS_EXECUTE_ERR  0x20210001u
#define SKIO_STS_NONE_DEVICE  0x20210002u
#define SKIO_STS_HANDLE_ERR   0x20210003u
#define SKIO_STS_PARAM_ERR    0x20210004u
#define SKIO_STS_USED_DEVICE  0x2021000Eu
#define STS_HOPPER_EMPTY      0x20028880u

#define OPT_BARCODE  0x20000000u
#define OPT_PRINTER  (0x10000000u | 0x08000000u)
#define PRINT_SLOTS  8

typedef struct { uint32_t dwOption; } SK_DEVICE_INFO;
typedef struct { SK_DEVICE_INFO Main; } SK_DV_SR3500_INFO;
typedef struct { uint32_t dwMode; } SK_DV_SR3500_MODE;
typedef struct { int32_t iBackSideReading; int32_t iColumns; } SK_DV_SR3500MARK_CONF;
typedef struct { int32_t iResoType; } SK_DV_SR3500IMG_CONF;
typedef struct { int32_t iRows; int32_t iColumns; } SK_DV_MARK_INFO;
typedef struct { int32_t left; int32_t top; int32_t right; int32_t bottom; } RECT;
typedef struct {
    int32_t iFace; RECT rectCutout; int32_t iColorType; int32_t iRotate; int32_t iResolution;
} SK_DV_IMAGE_DATA_CONF;
typedef struct { int32_t iEncoder; int32_t iParam; } SK_DV_IMAGE_FILE_CONF;
typedef struct { int32_t iArea; } OMR_BARCODE_AREA;

static struct {
    uint32_t handle;            /* non-zero while open */
    int omr;                    /* opened with SkDv_OpenWithOmrapi */
    uint32_t option;
    char hopper[4096];
    char **sheets;
    int nSheets, current;       /* current is -1 before the first feed */
    SK_DV_SR3500_MODE mode;
    SK_DV_SR3500MARK_CONF markConf;
    SK_DV_SR3500IMG_CONF imgConf;
    int barcodeUnit, printerUnit;
    OMR_BARCODE_AREA area;
    int readType, checkDigit, barOption, printMode, printPosition, printAngle, fontSize, fontPitch;
    char printSlots[PRINT_SLOTS][256];
} dev;

static uint32_t serial, lastError;
static int savesRunning;
static pthread_mutex_t saveLock = PTHREAD_MUTEX_INITIALIZER;
static pthread_cond_t saveDone = PTHREAD_COND_INITIALIZER;

static int isOpen(uint32_t h) { return h != 0 && h == dev.handle; }

/* The path of a file in the current sheet's folder. */
static int sheetFile(const char *name, char *path, size_t size)
{
    if (dev.current < 0) return 0;
    snprintf(path, size, "%s/%s/%s", dev.hopper, dev.sheets[dev.current], name);
    return 1;
}

static int isSheet(const struct dirent *e) { return e->d_name[0] != '.'; }

static void freeSheets(void)
{
    for (int i = 0; i < dev.nSheets; i++) free(dev.sheets[i]);
    free(dev.sheets);
    dev.sheets = NULL;
    dev.nSheets = 0;
}

static uint32_t openDevice(uint32_t *pHandle, int omr)
{
    const char *hopper = getenv("SKDV_HOPPER"), *option = getenv("SKDV_OPTION");
    struct dirent **list;
    struct stat st;
    if (dev.handle) return SKIO_STS_USED_DEVICE;
    if (!hopper || stat(hopper, &st) != 0 || !S_ISDIR(st.st_mode)) return SKIO_STS_NONE_DEVICE;
    int n = scandir(hopper, &list, isSheet, alphasort);
    if (n < 0) return SKIO_STS_NONE_DEVICE;
    memset(&dev, 0, sizeof dev);
    snprintf(dev.hopper, sizeof dev.hopper, "%s", hopper);
    dev.sheets = calloc(n ? n : 1, sizeof *dev.sheets);
    for (int i = 0; i < n; i++) {
        char path[8192];
        snprintf(path, sizeof path, "%s/%s", hopper, list[i]->d_name);
        if (stat(path, &st) == 0 && S_ISDIR(st.st_mode)) dev.sheets[dev.nSheets++] = strdup(list[i]->d_name);
        free(list[i]);
    }
    free(list);
    dev.current = -1;
    dev.omr = omr;
    dev.option = option ? (uint32_t)strtoul(option, NULL, 16) : 0x74000000u;
    dev.handle = *pHandle = ++serial;
    return SKIO_STS_SUCCESS;
}

uint32_t SkDv_OpenSingle(uint32_t *pHandle) { return openDevice(pHandle, 0); }
uint32_t SkDv_OpenWithOmrapi(uint32_t *pHandle) { return openDevice(pHandle, 1); }

uint32_t SkDv_Close(uint32_t h)
{
    if (!isOpen(h)) return SKIO_STS_HANDLE_ERR;
    pthread_mutex_lock(&saveLock);
    while (savesRunning > 0) pthread_cond_wait(&saveDone, &saveLock);
    pthread_mutex_unlock(&saveLock);
    freeSheets();
    dev.handle = 0;
    return SKIO_STS_SUCCESS;
}

uint32_t SkDv_ReqInit(uint32_t h) { return isOpen(h) ? SKIO_STS_SUCCESS : SKIO_STS_HANDLE_ERR; }

uint32_t SkDv_GetInfo(uint32_t h, SK_DV_SR3500_INFO *p)
{
    if (!isOpen(h)) return SKIO_STS_HANDLE_ERR;
    p->Main.dwOption = dev.option;
    return SKIO_STS_SUCCESS;
}

/* Get returns what the last Set stored; both only on an open handle. */
#define GET_SET(Name, Type, field) \
    uint32_t SkDv_Get##Name(uint32_t h, Type *p) { if (!isOpen(h)) return SKIO_STS_HANDLE_ERR; *p = dev.field; return SKIO_STS_SUCCESS; } \
    uint32_t SkDv_Set##Name(uint32_t h, Type *p) { if (!isOpen(h)) return SKIO_STS_HANDLE_ERR; dev.field = *p; return SKIO_STS_SUCCESS; }
GET_SET(Mode, SK_DV_SR3500_MODE, mode)
GET_SET(MarkConf, SK_DV_SR3500MARK_CONF, markConf)
GET_SET(ImageConf, SK_DV_SR3500IMG_CONF, imgConf)

static uint32_t feed(uint32_t h)
{
    if (!isOpen(h)) return SKIO_STS_HANDLE_ERR;
    if (dev.current + 1 >= dev.nSheets) return STS_HOPPER_EMPTY;
    dev.current++;
    return SKIO_STS_SUCCESS;
}

uint32_t SkDv_ReqFeedMarkSheet(uint32_t h) { return feed(h); }
uint32_t SkDv_ReqScanForm(uint32_t h) { return feed(h); }

/* Reads one face's grid, row-major, from front.csv or back.csv; no file gives an empty grid. */
uint32_t SkDv_ReqGetMarks(uint32_t h, uint32_t iFace, SK_DV_MARK_INFO *pInfo, uint8_t *pMarks, uint32_t *piBufSize)
{
    char path[8192], line[8192];
    if (!isOpen(h)) return SKIO_STS_HANDLE_ERR;
    if (iFace > 1 || (iFace == 1 && dev.markConf.iBackSideReading != 1)) return SKIO_STS_PARAM_ERR;
    if (!sheetFile(iFace ? "back.csv" : "front.csv", path, sizeof path)) return SKIO_STS_EXECUTE_ERR;
    FILE *f = fopen(path, "r");
    int rows = 0, columns = 0;
    if (f) {
        /* First pass: the grid's size. */
        while (fgets(line, sizeof line, f)) {
            if (strspn(line, " \t\r\n") == strlen(line)) continue;
            int n = 1;
            for (char *c = line; *c; c++) n += *c == ',';
            if (n > columns) columns = n;
            rows++;
        }
        if ((uint32_t)(rows * columns) > *piBufSize) { fclose(f); return SKIO_STS_PARAM_ERR; }
        rewind(f);
        memset(pMarks, 0, (size_t)rows * columns);
        int r = 0;
        while (r < rows && fgets(line, sizeof line, f)) {
            if (strspn(line, " \t\r\n") == strlen(line)) continue;
            char *c = line;
            for (int col = 0; col < columns && *c; col++) {
                pMarks[r * columns + col] = (uint8_t)strtol(c, &c, 10);
                c += strcspn(c, ",");
                if (*c == ',') c++;
            }
            r++;
        }
        fclose(f);
    }
    pInfo->iRows = rows;
    pInfo->iColumns = columns;
    *piBufSize = (uint32_t)(rows * columns);
    return SKIO_STS_SUCCESS;
}

static int copyFile(const char *from, const char *to)
{
    char buf[65536];
    size_t n;
    int ok = 1;
    FILE *in = fopen(from, "rb");
    if (!in) return 0;
    FILE *out = fopen(to, "wb");
    if (!out) { fclose(in); return 0; }
    while ((n = fread(buf, 1, sizeof buf, in)) > 0) ok &= fwrite(buf, 1, n, out) == n;
    ok &= !ferror(in);
    fclose(in);
    return (fclose(out) == 0) && ok;
}

/* Called on the save's thread when it ends, with the file name as given and the save's status. */
typedef uint32_t (*SAVE_CALLBACK)(SK_DV_IMAGE_DATA_CONF *, SK_DV_IMAGE_FILE_CONF *, const char *, uint32_t, void *);

typedef struct {
    char from[8192], to[8192], name[8192];
    SK_DV_IMAGE_DATA_CONF data;
    SK_DV_IMAGE_FILE_CONF file;
    SAVE_CALLBACK callback;
    void *parameter;
} SAVE_JOB;

/* Finds the face image of the current sheet and the target path with '/' for '\'. */
static uint32_t prepareSave(uint32_t h, const SK_DV_IMAGE_DATA_CONF *pConf, const char *strFilename, SAVE_JOB *job)
{
    struct stat st;
    if (!isOpen(h)) return SKIO_STS_HANDLE_ERR;
    if (!strFilename || (pConf->iFace != 0 && pConf->iFace != 1)) return SKIO_STS_PARAM_ERR;
    if (!sheetFile(pConf->iFace ? "back.bmp" : "front.bmp", job->from, sizeof job->from) || stat(job->from, &st) != 0)
        return SKIO_STS_EXECUTE_ERR;
    snprintf(job->to, sizeof job->to, "%s", strFilename);
    for (char *c = job->to; *c; c++) if (*c == '\\') *c = '/';
    return SKIO_STS_SUCCESS;
}

uint32_t SkDv_SaveImageData(uint32_t h, SK_DV_IMAGE_DATA_CONF *pImageDataConf, SK_DV_IMAGE_FILE_CONF *pImageFileConf, const char *strFilename)
{
    SAVE_JOB job;
    (void)pImageFileConf;
    uint32_t status = prepareSave(h, pImageDataConf, strFilename, &job);
    if (status == SKIO_STS_SUCCESS && !copyFile(job.from, job.to)) status = SKIO_STS_EXECUTE_ERR;
    return status;
}

static void *saveThread(void *arg)
{
    SAVE_JOB *job = arg;
    uint32_t status = copyFile(job->from, job->to) ? SKIO_STS_SUCCESS : SKIO_STS_EXECUTE_ERR;
    if (job->callback) job->callback(&job->data, &job->file, job->name, status, job->parameter);
    free(job);
    pthread_mutex_lock(&saveLock);
    savesRunning--;
    pthread_cond_broadcast(&saveDone);
    pthread_mutex_unlock(&saveLock);
    return NULL;
}

/* The same copy on a background thread, which then calls fnSaveImageCallback with lpParameter. */
uint32_t SkDv_SaveImageDataThread(uint32_t h, SK_DV_IMAGE_DATA_CONF *pImageDataConf, SK_DV_IMAGE_FILE_CONF *pImageFileConf,
                                  const char *strFilename, SAVE_CALLBACK fnSaveImageCallback, void *lpParameter)
{
    pthread_t thread;
    SAVE_JOB *job = malloc(sizeof *job);
    uint32_t status = job ? prepareSave(h, pImageDataConf, strFilename, job) : SKIO_STS_EXECUTE_ERR;
    if (status != SKIO_STS_SUCCESS) { free(job); return status; }
    snprintf(job->name, sizeof job->name, "%s", strFilename);
    job->data = *pImageDataConf;
    job->file = *pImageFileConf;
    job->callback = fnSaveImageCallback;
    job->parameter = lpParameter;
    pthread_mutex_lock(&saveLock);
    savesRunning++;
    pthread_mutex_unlock(&saveLock);
    if (pthread_create(&thread, NULL, saveThread, job) != 0) {
        free(job);
        pthread_mutex_lock(&saveLock);
        savesRunning--;
        pthread_mutex_unlock(&saveLock);
        return SKIO_STS_EXECUTE_ERR;
    }
    pthread_detach(thread);
    return SKIO_STS_SUCCESS;
}

/* Non-zero while a background save of the open device runs. */
uint32_t SkDv_IsThreadRunning(uint32_t h)
{
    pthread_mutex_lock(&saveLock);
    int running = isOpen(h) && savesRunning > 0;
    pthread_mutex_unlock(&saveLock);
    return running;
}

/* ===== OMR API: 1 on success; on failure 0, with the code kept for OMR_GetLastError. ===== */

static int fail(uint32_t code) { lastError = code; return 0; }

uint32_t OMR_GetLastError(void) { return lastError; }

/* 0 when the unit can be used, else the error code. */
static uint32_t unitReady(int unit)
{
    if (!dev.handle || !dev.omr) return SKIO_STS_HANDLE_ERR;
    return unit == 1 ? SKIO_STS_SUCCESS : SKIO_STS_EXECUTE_ERR;
}

static int setUnit(int *unit, int iUse, uint32_t optionBits)
{
    if (!dev.handle || !dev.omr) return fail(SKIO_STS_HANDLE_ERR);
    if (iUse == 1 && !(dev.option & optionBits)) return fail(SKIO_STS_NONE_DEVICE);
    *unit = iUse;
    return 1;
}

int OMR_SetBarcodeReaderUnit(int iUse) { return setUnit(&dev.barcodeUnit, iUse, OPT_BARCODE); }
int OMR_SetPrinterUnit(int iUse) { return setUnit(&dev.printerUnit, iUse, OPT_PRINTER); }

#define OMR_KEEP(Name, unit, field) \
    int OMR_##Name(int value) { uint32_t e = unitReady(dev.unit); if (e) return fail(e); dev.field = value; return 1; }
OMR_KEEP(SetBarCodeReadType, barcodeUnit, readType)
OMR_KEEP(SetPrintMode, printerUnit, printMode)
OMR_KEEP(SetPrintPosition, printerUnit, printPosition)
OMR_KEEP(SetPrintAngle, printerUnit, printAngle)
OMR_KEEP(SetPrintFontSize, printerUnit, fontSize)
OMR_KEEP(SetPrintFontPitch, printerUnit, fontPitch)

int OMR_SetBarCodeArea(OMR_BARCODE_AREA *pArea)
{
    uint32_t e = unitReady(dev.barcodeUnit);
    if (e) return fail(e);
    dev.area = *pArea;
    return 1;
}

int OMR_SetBarCodeCheckDigit(char cBarType, int iCheck)
{
    uint32_t e = unitReady(dev.barcodeUnit);
    if (e) return fail(e);
    dev.checkDigit = (cBarType << 8) | (iCheck & 0xFF);
    return 1;
}

int OMR_SetBarCodeOption(char cBarType, int iOption)
{
    uint32_t e = unitReady(dev.barcodeUnit);
    if (e) return fail(e);
    dev.barOption = (cBarType << 8) | (iOption & 0xFF);
    return 1;
}

/* Line nIndex (from 1) of the current sheet's barcodes.txt, or the count when nIndex is 0. */
static int barcodeLine(int nIndex, char *line, size_t size)
{
    char path[8192];
    int count = 0;
    FILE *f = sheetFile("barcodes.txt", path, sizeof path) ? fopen(path, "r") : NULL;
    if (!f) return 0;
    while (fgets(line, (int)size, f)) {
        line[strcspn(line, "\r\n")] = '\0';
        if (line[0] && ++count == nIndex) break;
    }
    fclose(f);
    return count;
}

int OMR_GetBarcodeInfo(int *nReadCount, int *nErrCount)
{
    char line[4096];
    uint32_t e = unitReady(dev.barcodeUnit);
    if (e) return fail(e);
    if (dev.current < 0) return fail(SKIO_STS_EXECUTE_ERR);
    *nReadCount = barcodeLine(0, line, sizeof line);
    *nErrCount = 0;
    return 1;
}

int OMR_GetBarcodeData(int nIndex, uint8_t *pType, int *pDataLen, uint8_t *pData)
{
    char line[4096];
    uint32_t e = unitReady(dev.barcodeUnit);
    if (e) return fail(e);
    if (nIndex < 1 || barcodeLine(nIndex, line, sizeof line) != nIndex) return fail(SKIO_STS_PARAM_ERR);
    const char *data = line[1] == ' ' ? line + 2 : line + 1;
    int length = (int)strlen(data);
    if (length > *pDataLen) length = *pDataLen > 0 ? *pDataLen : 0;
    *pType = (uint8_t)line[0];
    memcpy(pData, data, (size_t)length);
    *pDataLen = length;
    return 1;
}

int OMR_SetPrintString(int iNo, const char *strPrint)
{
    uint32_t e = unitReady(dev.printerUnit);
    if (e) return fail(e);
    if (iNo < 1 || iNo > PRINT_SLOTS || !strPrint) return fail(SKIO_STS_PARAM_ERR);
    snprintf(dev.printSlots[iNo - 1], sizeof dev.printSlots[0], "%s", strPrint);
    return 1;
}

/* Prints the three slots, in the order given, as one line of the sheet's printed.txt. */
int OMR_SetPrintOrder(int iFirst, int iSecond, int iThird)
{
    char path[8192];
    int order[3] = { iFirst, iSecond, iThird };
    uint32_t e = unitReady(dev.printerUnit);
    if (e) return fail(e);
    for (int i = 0; i < 3; i++)
        if (order[i] < 1 || order[i] > PRINT_SLOTS) return fail(SKIO_STS_PARAM_ERR);
    FILE *f = sheetFile("printed.txt", path, sizeof path) ? fopen(path, "a") : NULL;
    if (!f) return fail(SKIO_STS_EXECUTE_ERR);
    fprintf(f, "%s%s%s\n", dev.printSlots[order[0] - 1], dev.printSlots[order[1] - 1], dev.printSlots[order[2] - 1]);
    return fclose(f) == 0 ? 1 : fail(SKIO_STS_EXECUTE_ERR);
}
