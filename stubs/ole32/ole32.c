/* Stand-in for Windows ole32.dll: StgOpenStorage with the IStorage/IStream members that OleStorage reaches when reading, over libgsf's compound-file reader. */
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include <gsf/gsf-infile.h>
#include <gsf/gsf-infile-msole.h>
#include <gsf/gsf-input-stdio.h>

typedef int32_t HRESULT;
#define S_OK				0
#define E_NOTIMPL			((HRESULT)0x80004001)
#define E_NOINTERFACE		((HRESULT)0x80004002)
#define STG_E_FILENOTFOUND	((HRESULT)0x80030002)
#define STG_E_READFAULT		((HRESULT)0x8003001E)

/* System.Runtime.InteropServices.ComTypes.STATSTG */
typedef struct {
	uint16_t	*pwcsName;
	uint32_t	type;
	uint64_t	cbSize;
	uint32_t	mtime[2], ctime[2], atime[2];
	uint32_t	grfMode, grfLocksSupported;
	uint8_t		clsid[16];
	uint32_t	grfStateBits, reserved;
} STATSTG;

typedef struct Object {
	void		**vtbl;
	int			ref;
	GObject		*gsf;		/* GsfInfile (IStorage) or GsfInput (IStream) */
	uint8_t		iid;		/* first byte of the interface id: 0x0b IStorage, 0x0c IStream */
} Object;

static HRESULT QueryInterface (Object *self, const uint8_t *iid, void **out)
{
	static const uint8_t	tail[12] ={ 0, 0, 0, 0, 0xC0, 0, 0, 0, 0, 0, 0, 0x46 };
	if ((iid[0] == 0 || iid[0] == self->iid) && iid[1] == 0 && iid[2] == 0 && iid[3] == 0 && memcmp (iid +4, tail, 12) == 0) {
		self->ref ++;
		*out	=self;
		return S_OK;
	}
	*out	=NULL;
	return E_NOINTERFACE;
}
static uint32_t AddRef (Object *self)
{
	return ++ self->ref;
}
static uint32_t Release (Object *self)
{
	if (-- self->ref > 0)
		return self->ref;
	g_object_unref (self->gsf);
	free (self);
	return 0;
}
static HRESULT NotImplemented (void)
{
	return E_NOTIMPL;
}

static Object *NewObject (void **vtbl, GObject *gsf, uint8_t iid)
{
	Object	*self	=calloc (1, sizeof (Object));
	self->vtbl	=vtbl;
	self->ref	=1;
	self->gsf	=gsf;
	self->iid	=iid;
	return self;
}

/* IStream */
static HRESULT StreamRead (Object *self, uint8_t *pv, uint32_t cb, uint32_t *pcbRead)
{
	GsfInput	*input	=GSF_INPUT (self->gsf);
	gsf_off_t	remain	=gsf_input_remaining (input);
	uint32_t	n		=(remain < cb ? (uint32_t)remain : cb);
	if (n > 0 && gsf_input_read (input, n, pv) == NULL)
		return STG_E_READFAULT;
	if (pcbRead != NULL)
		*pcbRead	=n;
	return S_OK;
}
static HRESULT StreamCommit (Object *self, uint32_t flags)
{
	return S_OK;		/* 読み込み専用 */
}
static HRESULT StreamStat (Object *self, STATSTG *stat, uint32_t flag)
{
	memset (stat, 0, sizeof (STATSTG));
	stat->type		=2;		/* STGTY_STREAM */
	stat->cbSize	=gsf_input_size (GSF_INPUT (self->gsf));
	return S_OK;
}
static void *streamVtbl[] ={
	QueryInterface, AddRef, Release,
	StreamRead, NotImplemented, NotImplemented, NotImplemented, NotImplemented,		/* Read Write Seek SetSize CopyTo */
	StreamCommit, NotImplemented, NotImplemented, NotImplemented,					/* Commit Revert LockRegion UnlockRegion */
	StreamStat, NotImplemented														/* Stat Clone */
};

/* IStorage */
static HRESULT StorageOpenStream (Object *self, const uint16_t *name, void *reserved1, uint32_t mode, uint32_t reserved2, Object **ppstm)
{
	gchar		*utf8	=g_utf16_to_utf8 (name, -1, NULL, NULL, NULL);
	GsfInput	*child	=gsf_infile_child_by_name (GSF_INFILE (self->gsf), utf8);
	g_free (utf8);
	*ppstm	=(child != NULL ? NewObject (streamVtbl, G_OBJECT (child), 0x0c) : NULL);
	return (child != NULL ? S_OK : STG_E_FILENOTFOUND);
}
static void *storageVtbl[] ={
	QueryInterface, AddRef, Release,
	NotImplemented, StorageOpenStream, NotImplemented, NotImplemented,				/* CreateStream OpenStream CreateStorage OpenStorage */
	NotImplemented, NotImplemented, NotImplemented, NotImplemented,					/* CopyTo MoveElementTo Commit Revert */
	NotImplemented, NotImplemented, NotImplemented, NotImplemented,					/* EnumElements DestroyElement RenameElement SetElementTimes */
	NotImplemented, NotImplemented, NotImplemented									/* SetClass SetStateBits Stat */
};

HRESULT StgOpenStorage (const uint16_t *pwcsName, void *pstgPriority, uint32_t grfMode, void *snbExclude, uint32_t reserved, Object **ppstgOpen)
{
	gchar		*utf8	=g_utf16_to_utf8 (pwcsName, -1, NULL, NULL, NULL);
	GsfInput	*input	=gsf_input_stdio_new (utf8, NULL);
	GsfInfile	*infile	=(input != NULL ? gsf_infile_msole_new (input, NULL) : NULL);
	g_free (utf8);
	if (input != NULL)
		g_object_unref (input);
	*ppstgOpen	=(infile != NULL ? NewObject (storageVtbl, G_OBJECT (infile), 0x0b) : NULL);
	return (infile != NULL ? S_OK : STG_E_FILENOTFOUND);
}
