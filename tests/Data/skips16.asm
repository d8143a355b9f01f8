; The compare and skip family and BTG. Each instruction that must be skipped would set a bit of
; 0x21; each that must run sets a bit of 0x20.
        list    p=18f4550
        #include <p18f4550.inc>
        org     0
        clrf    0x20, A
        clrf    0x21, A
        movlw   0x05
        movwf   0x22, A
        cpfseq  0x22, A         ; equal: skip
        bsf     0x21, 0, A
        cpfsgt  0x22, A         ; not greater: no skip
        bsf     0x20, 0, A
        movlw   0x04
        cpfsgt  0x22, A         ; 5 > 4: skip
        bsf     0x21, 1, A
        cpfslt  0x22, A         ; not less: no skip
        bsf     0x20, 1, A
        movlw   0x06
        cpfslt  0x22, A         ; 5 < 6: skip
        bsf     0x21, 2, A
        tstfsz  0x22, A         ; not zero: no skip
        bsf     0x20, 2, A
        clrf    0x23, A
        tstfsz  0x23, A         ; zero: skip
        bsf     0x21, 3, A
        movlw   0x02
        movwf   0x24, A
        decfsz  0x24, F, A      ; 1: no skip
        bsf     0x20, 3, A
        dcfsnz  0x24, F, A      ; 0: no skip
        bsf     0x20, 4, A
        infsnz  0x24, F, A      ; 1: skip
        bsf     0x21, 4, A
        btfsc   0x24, 0, A      ; set: no skip
        bsf     0x20, 5, A
        btfss   0x24, 0, A      ; set: skip
        bsf     0x21, 5, A
        btg     0x24, 7, A      ; 0x81
        btg     0x24, 0, A      ; 0x80
        setf    0x25, A         ; 0xFF
        incfsz  0x25, F, A      ; 0: skip over a two-word instruction
        goto    $
        bsf     0x20, 6, A      ; 0x20 = 0x7F, 0x21 = 0
        goto    $
        end
