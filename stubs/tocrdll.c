/*
 * Stand-in for TOCRdll, the commercial Windows OCR engine that BRADEVIA binds through
 * TOCRDeclares.vb. Written from the project's callers, with only the calls that its jobs reach;
 * the recognition, page count, resolution and orientation are handed on to Tesseract and
 * Leptonica. Jobs run to the end inside TOCRDoJob, so a status of 0 (running) is never seen.
 * Return codes: 0 success, anything else an error.
 */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <leptonica/allheaders.h>
#include <tesseract/capi.h>

#define MAX_JOBS 16
#define ERR_JOB 1      /* no such job, or the job is not open */
#define ERR_NO_JOB 2   /* every job is open */
#define ERR_FILE 3     /* the file cannot be read as a TIFF */
#define ERR_RESULTS 4  /* the job has no results to give */
#define STATUS_DONE 1
#define STATUS_FAILED 2

/* TOCRDeclares.TOCRJOBINFO, marshalled with its String as a char pointer. */
typedef struct {
    int32_t JobType;
    const char *InputFile;
    int32_t PageNo;
    int32_t StructId;
    int32_t SectioningOn;
} JobInfo;

#pragma pack(push, 4)
typedef struct {
    int32_t NumItems, XPixelsPerInch, YPixelsPerInch;
} ResultsHeader;

typedef struct {
    int16_t StructId, OCRCha;
    float Confidence;
    int16_t XPos, YPos, XDim, YDim;
} ResultsItem;
#pragma pack(pop)

typedef struct {
    int open, status, orientation, count;
    ResultsHeader header;
    ResultsItem *items;
} Job;

static Job jobs[MAX_JOBS];

static Job *open_job(int job_no) {
    if (job_no < 0 || job_no >= MAX_JOBS || !jobs[job_no].open) return NULL;
    return &jobs[job_no];
}

static void clear_results(Job *job) {
    free(job->items);
    job->items = NULL;
    job->count = 0;
    memset(&job->header, 0, sizeof job->header);
}

/* The callers build Windows-style names: turn the backslashes into slashes. */
static char *unix_path(const char *name) {
    char *path = strdup(name ? name : "");
    for (char *c = path; *c; c++)
        if (*c == '\\') *c = '/';
    return path;
}

/* The stand-in shows no messages, and no caller reads the mode back: accepted and ignored. */
int TOCRSetErrorMode(int job_no, int mode) {
    (void)job_no;
    (void)mode;
    return 0;
}

/* The pass ids are passed through unused. */
int TOCRInitialise(int *job_no, const int *pass_ids) {
    (void)pass_ids;
    for (int i = 0; i < MAX_JOBS; i++) {
        if (!jobs[i].open) {
            memset(&jobs[i], 0, sizeof jobs[i]);
            jobs[i].open = 1;
            *job_no = i;
            return 0;
        }
    }
    return ERR_NO_JOB;
}

/* Closes one job, or every job for -1. */
int TOCRShutdown(int job_no) {
    for (int i = 0; i < MAX_JOBS; i++) {
        if ((job_no == -1 || job_no == i) && jobs[i].open) {
            clear_results(&jobs[i]);
            jobs[i].open = 0;
        }
    }
    return job_no == -1 || (job_no >= 0 && job_no < MAX_JOBS) ? 0 : ERR_JOB;
}

int TOCRGetNumPages(int job_no, const char *file_name, int job_type, int *pages) {
    (void)job_no;
    (void)job_type;
    char *path = unix_path(file_name);
    FILE *fp = fopen(path, "rb");
    l_int32 count = 0;
    int rc = !fp || tiffGetCount(fp, &count) ? ERR_FILE : 0;
    if (fp) fclose(fp);
    free(path);
    *pages = count;
    return rc;
}

static void add_item(Job *job, int code, float confidence, int left, int top, int width, int height) {
    ResultsItem *item;
    job->items = realloc(job->items, (job->count + 1) * sizeof *job->items);
    item = &job->items[job->count++];
    item->StructId = 0;
    item->OCRCha = (int16_t)(code < 256 ? code : '?');
    item->Confidence = confidence;
    item->XPos = (int16_t)left;
    item->YPos = (int16_t)top;
    item->XDim = (int16_t)width;
    item->YDim = (int16_t)height;
}

/* Tesseract's orientation detection: quarter turns, clockwise, that the page has been turned. */
static int detect_orientation(PIX *pix) {
    TessBaseAPI *osd = TessBaseAPICreate();
    int degrees = 0, quarters = 0;
    float orientation_confidence, script_confidence;
    const char *script; /* points into Tesseract's own tables: not freed */
    if (TessBaseAPIInit3(osd, NULL, "osd") == 0) {
        TessBaseAPISetImage2(osd, pix);
        if (TessBaseAPIDetectOrientationScript(osd, &degrees, &orientation_confidence, &script,
                                               &script_confidence))
            quarters = degrees / 90 % 4;
    }
    TessBaseAPIDelete(osd);
    return quarters;
}

/* One item per character, a space item boxed on the gap between the words of a line, and a
 * carriage return (13) between lines. */
static int recognise(Job *job, PIX *pix, int sectioning) {
    TessBaseAPI *api = TessBaseAPICreate();
    int rc = ERR_FILE;
    if (TessBaseAPIInit3(api, NULL, "eng") == 0) {
        TessBaseAPISetPageSegMode(api, sectioning ? PSM_AUTO : PSM_SINGLE_BLOCK);
        TessBaseAPISetImage2(api, pix);
        if (pixGetXRes(pix) > 0) TessBaseAPISetSourceResolution(api, pixGetXRes(pix));
        if (TessBaseAPIRecognize(api, NULL) == 0) {
            TessResultIterator *ri = TessBaseAPIGetIterator(api);
            rc = 0;
            if (ri) {
                TessPageIterator *pi = TessResultIteratorGetPageIterator(ri);
                int any = 0, last_right = 0;
                do {
                    int left, top, right, bottom, line_left, line_top, line_right, line_bottom;
                    char *text = TessResultIteratorGetUTF8Text(ri, RIL_SYMBOL);
                    if (!text || !TessPageIteratorBoundingBox(pi, RIL_SYMBOL, &left, &top, &right, &bottom)) {
                        TessDeleteText(text);
                        continue;
                    }
                    float confidence = TessResultIteratorConfidence(ri, RIL_SYMBOL) / 100.0f;
                    if (any && TessPageIteratorIsAtBeginningOf(pi, RIL_TEXTLINE)) {
                        add_item(job, 13, 1.0f, 0, 0, 0, 0);
                    } else if (any && TessPageIteratorIsAtBeginningOf(pi, RIL_WORD)) {
                        TessPageIteratorBoundingBox(pi, RIL_TEXTLINE, &line_left, &line_top, &line_right, &line_bottom);
                        add_item(job, ' ', TessResultIteratorConfidence(ri, RIL_WORD) / 100.0f, last_right,
                                 line_top, left > last_right ? left - last_right : 0, line_bottom - line_top);
                    }
                    /* UTF-8 to code points; a symbol of several gets its box for each. */
                    for (const unsigned char *s = (const unsigned char *)text; *s;) {
                        int code = *s++, more = code >= 0xF0 ? 3 : code >= 0xE0 ? 2 : code >= 0xC0 ? 1 : 0;
                        if (more) code &= 0x3F >> more;
                        for (; more && (*s & 0xC0) == 0x80; more--) code = code << 6 | (*s++ & 0x3F);
                        add_item(job, code, confidence, left, top, right - left, bottom - top);
                    }
                    last_right = right;
                    any = 1;
                    TessDeleteText(text);
                } while (TessPageIteratorNext(pi, RIL_SYMBOL));
                TessResultIteratorDelete(ri);
            }
        }
    }
    TessBaseAPIDelete(api);
    return rc;
}

/* JobType 0: page PageNo (0-based) of a TIFF, turned upright, then recognised. */
int TOCRDoJob(int job_no, const JobInfo *info) {
    Job *job = open_job(job_no);
    if (!job) return ERR_JOB;
    clear_results(job);
    job->status = STATUS_FAILED;
    job->orientation = 0;
    char *path = unix_path(info->InputFile);
    PIX *pix = info->JobType == 0 && info->PageNo >= 0 ? pixReadTiff(path, info->PageNo) : NULL;
    free(path);
    if (!pix) return 0;
    job->orientation = detect_orientation(pix);
    PIX *upright = pixRotateOrth(pix, (4 - job->orientation) % 4);
    job->header.XPixelsPerInch = pixGetXRes(upright);
    job->header.YPixelsPerInch = pixGetYRes(upright);
    if (recognise(job, upright, info->SectioningOn) == 0) {
        job->header.NumItems = job->count;
        job->status = STATUS_DONE;
    } else {
        clear_results(job);
    }
    pixDestroy(&upright);
    pixDestroy(&pix);
    return 0;
}

int TOCRGetJobStatusEx(int job_no, int *status, float *progress, int *orientation) {
    Job *job = open_job(job_no);
    if (!job) return ERR_JOB;
    *status = job->status;
    *progress = job->status ? 1.0f : 0.0f;
    *orientation = job->orientation;
    return 0;
}

int TOCRGetJobStatus(int job_no, int *status) {
    float progress;
    int orientation;
    return TOCRGetJobStatusEx(job_no, status, &progress, &orientation);
}

/* Two calls: while *length is smaller than the results, only the length is returned; then the
 * header and the items back to back. */
int TOCRGetJobResults(int job_no, int *length, unsigned char *results) {
    Job *job = open_job(job_no);
    if (!job) return ERR_JOB;
    if (job->status != STATUS_DONE) return ERR_RESULTS;
    int size = (int)(sizeof job->header + job->count * sizeof *job->items);
    if (*length >= size) {
        memcpy(results, &job->header, sizeof job->header);
        if (job->count) memcpy(results + sizeof job->header, job->items, job->count * sizeof *job->items);
    }
    *length = size;
    return 0;
}
